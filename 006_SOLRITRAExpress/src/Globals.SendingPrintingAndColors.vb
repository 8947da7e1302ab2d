Option Compare Text
Imports System.ServiceModel
Imports System.Threading
Imports System.IO
Imports System.Text
Imports SOLRITRA_Express.Common
Imports nsoftware.IPWorks
Imports Newtonsoft.Json
Imports Microsoft.Win32
Imports SOLRITRA_Express.ExpressSOLRITRAExpressService
Imports System.Drawing.Printing
Imports System.Reflection
Imports GMap.NET.WindowsForms

Partial Public Module Globals

    ''' <summary>
    ''' Returns at once after starting one below-normal-priority thread per message, so the caller
    ''' never waits on the network; the thread is added to lstBackgroundThreads before Start so its
    ''' own removal at the end of MessageServerSendthread always finds it.
    ''' </summary>
    Public Sub StartSendToMessageServer(ByVal strMessageId As String, ByVal strMessageServer As String, Optional ByVal blnSendOutbox As Boolean = False)

        If blnProgramClosing Then Return
        Try

            Dim objInfo As New AutoMessageServerInfo
            objInfo.strMessageId = strMessageId
            objInfo.strMessageServer = strMessageServer
            objInfo.blnSendOutbox = blnSendOutbox

            ' A background thread does not keep the process alive, so closing the program is not
            ' held up by a send that is still waiting or connecting.
            Dim thrSend As New Thread(AddressOf MessageServerSendthread) With {
                .IsBackground = True
            }

            ' The thread keeps a reference to itself in the info object so it can take itself out
            ' of lstBackgroundThreads when done.
            objInfo.thrSendThread = thrSend

            SyncLock objBackgroundTaskLock
                lstBackgroundThreads.Add(thrSend)
            End SyncLock

            thrSend.Priority = ThreadPriority.BelowNormal
            thrSend.Start(objInfo)
        Catch
            Exceptions("[Globals.StartSendToMessageServer] exception: " & Err.Description, True)

        End Try

    End Sub

    ''' <summary>
    ''' Resolves the server name as a mail server first and falls back to a P2P server; if neither
    ''' is found or the program is closing, nothing is sent, but the thread still removes itself
    ''' from the list at the end.
    ''' </summary>
    Private Sub MessageServerSendthread(ByVal objArg As Object)

        If objArg Is Nothing Then Return
        Dim objInfo As AutoMessageServerInfo = objArg
        Dim objStation As TelnetStationClass = FindMailServer(objInfo.strMessageServer)
        If objStation Is Nothing Then objStation = FindP2PServer(objInfo.strMessageServer)
        ' A session the user starts sends the Outbox whatever the background-poll setting.
        If objStation IsNot Nothing And objInfo.blnSendOutbox Then objStation.blnAutoSendMessages = True

        If objStation IsNot Nothing And Not blnProgramClosing Then

            ' Only one background send runs at a time; every other send thread blocks here until
            ' the current one releases the lock.
            SyncLock objBackgroundSendLock

                Dim objTelnet As TelnetMESHBackground = Nothing
                Try
                    If objInfo.strMessageServer = strCMSMailServer Then blnBackgroundTelnetActive = True
                    ' The station type decides whether the post-office send runs in P2P mode, and
                    ' the station's B2 session type picks how the TelnetMESHBackground object is
                    ' built.
                    Dim blnIsP2P As Boolean = (objStation.enmStationType = TelnetStationType.TelnetP2P)
                    objTelnet = New TelnetMESHBackground(objStation.enmB2SessionType)
                    objTelnet.SendMessageToPostOffice(objInfo.strMessageId, objStation, blnIsP2P)

                Catch
                    Exceptions("Globals.MessageServerSendthread exception: " & Err.Description, True)
                Finally
                    ' Closing in Finally releases the connection even when SendMessageToPostOffice
                    ' throws.
                    If objTelnet IsNot Nothing Then objTelnet.Close()
                    objTelnet = Nothing
                    If objInfo.strMessageServer = strCMSMailServer Then blnBackgroundTelnetActive = False
                End Try

            End SyncLock

        End If

        ' Runs whether or not a send took place, so threads that found no station or saw the
        ' program closing are also removed.
        SyncLock objBackgroundTaskLock
            Try
                lstBackgroundThreads.Remove(objInfo.thrSendThread)
            Catch
            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' Loads the text into objPrinterStream and lets PrintPage draw it; Print raises the PrintPage
    ''' events, which keep asking for pages until the stream and any wrapped remainder are used up.
    ''' </summary>
    Public Sub PrintText(ByVal strText As String, Optional strTitle As String = "")

        'Creates the System.Drawing.Printing.PrintDocument object, sets
        'the PrintPage Event handler, lets the user specify the printer
        'to use, and calls to the printing routine.

        Dim objPrintDialog = New PrintDialog()
        ' Only whole-document printing is offered; PrintPage always starts at the next unread line
        ' and never looks at page ranges or a selection.
        objPrintDialog.AllowPrintToFile = False
        objPrintDialog.AllowSelection = False
        objPrintDialog.AllowCurrentPage = False
        objPrintDialog.AllowSomePages = False
        Try
            If objPrintDialog.ShowDialog() = DialogResult.OK Then
                objPrinterStream = New StringReader(strText)
                Dim objDocument As New Printing.PrintDocument()
                ' The document is created after the dialog closes, so the chosen printer, copies,
                ' collation, duplex and range are copied across one by one.
                objDocument.PrinterSettings.PrinterName = objPrintDialog.PrinterSettings.PrinterName
                objDocument.PrinterSettings.Collate = objPrintDialog.PrinterSettings.Collate
                objDocument.PrinterSettings.Copies = objPrintDialog.PrinterSettings.Copies
                objDocument.PrinterSettings.Duplex = objPrintDialog.PrinterSettings.Duplex
                objDocument.PrinterSettings.PrintRange = objPrintDialog.PrinterSettings.PrintRange
                If strTitle <> "" Then objDocument.DocumentName = strTitle
                AddHandler objDocument.PrintPage, AddressOf PrintPage
                objDocument.Print()
            End If
        Catch
            Exceptions("MessageReader.mnuPrint exception: " & Err.Description, True)
            MessageBox.Show("Error printing message: " & Err.Description, "Printing error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Draws one page in Courier New 10; the Static strExtra keeps the rest of a wrapped line
    ''' between page events, so a line split at the bottom of one page carries on at the top of the
    ''' next.
    ''' </summary>
    Private Sub PrintPage(ByVal s As Object,
                          ByVal e As Printing.PrintPageEventArgs)

        Dim intIndex As Integer = 0
        Dim dblLinesPerPage As Single = 0
        Dim dblYpos As Single = 0
        Dim dblXpos As Single = e.MarginBounds.Left
        Dim dblTopMargin As Single = e.MarginBounds.Top
        Dim strLine As String = ""

        Dim objFont As Font = New Font("Courier New", 10)
        Dim strOutput As String = ""
        Static strExtra As String = ""

        'Calculate the number of lines per page.
        Dim intPos As Integer
        Try
            ' With a margin height of 1000 and a line height of 16 this gives 62.5, and the loop
            ' below, which runs while the index is under 62.5, draws 63 lines (index 0 through
            ' 62).
            dblLinesPerPage = e.MarginBounds.Height / objFont.GetHeight(e.Graphics)
            'Print each line of the inputstream file to the page, 
            'one line at a time.
            Do While intIndex < dblLinesPerPage
                ' A leftover piece from the previous wrap is printed before any new line is read
                ' from the stream.
                If strExtra = "" Then
                    strLine = objPrinterStream.ReadLine
                    ' ReadLine returns Nothing at the end of the text, which ends the page and,
                    ' through the check after the loop, the job.
                    If IsNothing(strLine) Then Exit Do
                Else
                    strLine = strExtra
                    strExtra = ""
                End If
                ' Check for line too long. If so, back up to last space before intPrintLineWrapLength chars
                If strLine.Length > intPrintLineWrapLength And blnPrintLineWrap Then
                    ' With wrap length 10 and the line "hello world again", the first 10
                    ' characters are "hello worl" and the last space is at 5, so "hello" is
                    ' printed and "world again" carries over; that then splits into "world" and
                    ' "again".
                    intPos = strLine.Substring(0, intPrintLineWrapLength).LastIndexOf(" ")
                    ' With no space in the first intPrintLineWrapLength characters, the line is
                    ' cut hard at exactly that length.
                    If intPos < 0 Then
                        strOutput = strLine.Substring(0, intPrintLineWrapLength)
                        strExtra = strLine.Substring(intPrintLineWrapLength)
                    Else
                        strOutput = strLine.Substring(0, intPos)
                        If strLine.Length > intPos Then
                            ' The space at the break point is dropped, so the continued line does
                            ' not start with a blank.
                            strExtra = strLine.Substring(intPos + 1)
                        Else
                            strExtra = ""
                        End If
                    End If
                Else
                    strOutput = strLine
                    strExtra = ""
                End If
                ' Each line sits one font height below the previous one, measured from the top
                ' margin.
                dblYpos = dblTopMargin + (intIndex * objFont.GetHeight(e.Graphics))
                e.Graphics.DrawString(strOutput, objFont, Brushes.Black, dblXpos, dblYpos,
                New StringFormat())
                intIndex += 1

            Loop

            ' Another page is requested while a wrapped remainder is pending or while the loop
            ' stopped because the page was full rather than because the stream ran out.
            If strExtra <> "" Or objPrinterStream.Peek() <> -1 Then
                e.HasMorePages = True
            Else
                e.HasMorePages = False
            End If

        Catch
            Exceptions("[Main.PrintMessage] " & Err.Description, True)
            e.HasMorePages = False
        Finally
            objFont.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' The bitmap passed in is disposed in the Finally block on every path, including a cancelled
    ''' dialog, so the caller must not use it after this call.
    ''' </summary>
    Public Sub PrintImage(ByVal objImage As Bitmap, Optional blnLandscape As Boolean = True)

        'Creates the System.Drawing.Printing.PrintDocument object, sets
        'the PrintPage Event handler, lets the user specify the printer
        'to use, and calls to the printing routine.

        objPrintImage = objImage

        Try
            Using objPrintDialog As New PrintDialog()

                objPrintDialog.AllowPrintToFile = False
                objPrintDialog.AllowSelection = False
                objPrintDialog.AllowCurrentPage = False
                objPrintDialog.AllowSomePages = False
                ' Landscape is preset on the dialog so its page preview matches, and it is set
                ' again on the new document because the document does not inherit it.
                objPrintDialog.PrinterSettings.DefaultPageSettings.Landscape = blnLandscape

                If objPrintDialog.ShowDialog() <> DialogResult.OK Then Return

                Using objDocument As New Printing.PrintDocument()

                    objDocument.PrinterSettings.PrinterName = objPrintDialog.PrinterSettings.PrinterName
                    objDocument.PrinterSettings.Collate = objPrintDialog.PrinterSettings.Collate
                    objDocument.PrinterSettings.Copies = objPrintDialog.PrinterSettings.Copies
                    objDocument.PrinterSettings.Duplex = objPrintDialog.PrinterSettings.Duplex
                    objDocument.PrinterSettings.PrintRange = objPrintDialog.PrinterSettings.PrintRange
                    objDocument.DefaultPageSettings.Landscape = blnLandscape
                    AddHandler objDocument.PrintPage, AddressOf myPrintDocument2_PrintPage
                    Try
                        objDocument.Print()
                    Finally
                        ' Removing the handler in Finally keeps the document from holding a
                        ' reference to this handler once printing ends or fails.
                        RemoveHandler objDocument.PrintPage, AddressOf myPrintDocument2_PrintPage
                    End Try

                End Using

            End Using

        Catch
            Exceptions("PrintImage exception: " & Err.Description, True)
        Finally
            If objPrintImage IsNot Nothing Then
                DisposeSilently(objPrintImage)
                objPrintImage = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Draws the image once at the top-left corner of the page; HasMorePages is left at its default
    ''' False, so the job is a single page.
    ''' </summary>
    Private Sub myPrintDocument2_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Try
            e.Graphics.DrawImage(objPrintImage, 0, 0)
        Catch
            Exceptions("Globals.myPrintDocument2_PrintPage exception: " & Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns KnownColor names that are plain named colors: the numeric check drops the leading
    ''' block of members up to and including Transparent, and the SystemColors property check drops
    ''' the system colors that the enum declares after it.
    ''' </summary>
    Public Function GetSystemColors() As List(Of String)
        ' Get a list of all named colors by getting list of all KnownColors
        ' (System colors are KnownColors too, so those found in SystemColors are skipped)
        Dim lstColors As New List(Of String)
        Dim ty As Type = GetType(SystemColors)
        For Each strColor As String In [Enum].GetNames(GetType(KnownColor))
            Dim intColorId As Integer = CType([Enum].Parse(GetType(KnownColor), strColor), KnownColor)
            If intColorId <= KnownColor.Transparent Then Continue For
            If ty.GetProperty(strColor) Is Nothing Then lstColors.Add(strColor)
        Next strColor
        Return lstColors
    End Function
    ''' <summary>
    ''' Passing blnSetColor False changes only the font and keeps the control's existing colors.
    ''' </summary>
    Public Sub SetTextFontAndColors(ByVal txt As TextBox, Optional blnSetColor As Boolean = True)

        If fntText IsNot Nothing Then txt.Font = fntText
        If blnSetColor Then
            txt.BackColor = clrBackColorText
            txt.ForeColor = clrForeColorText
        End If

    End Sub
    Public Sub SetComboFontAndColors(ByVal cmb As ComboBox)

        If fntText IsNot Nothing Then cmb.Font = fntText
        cmb.BackColor = clrBackColorText
        cmb.ForeColor = clrForeColorText

    End Sub
    ''' <summary>
    ''' Opens a document in the program the desktop links to its type.
    ''' </summary>
    Public Sub OpenDocument(ByVal strPath As String)
        ' Mono's shell starts no viewer for a document: xdg-open does, given a "/" path in quotes
        If Environment.OSVersion.Platform = PlatformID.Unix Then Process.Start("xdg-open", """" & strPath.Replace("\"c, "/"c) & """") Else Process.Start(strPath)
    End Sub

    ''' <summary>
    ''' Scans the machine-wide font list in the registry only; a match is any value name that starts
    ''' with the family name and points to a .ttf, .ttc or .otf file, so "Arial" is also satisfied
    ''' by entries such as "Arial Black".
    ''' </summary>
    Public Function IsTrueTypeFont(ByVal fontFamilyName As String) As Boolean
        ' Checks if a font family is a TrueType font (installed as .ttf)
        ' Returns False if the font is not installed or not a .ttf file.

        If String.IsNullOrWhiteSpace(fontFamilyName) OrElse fontFamilyName.Trim() = "?" Then Return False

        fontFamilyName = fontFamilyName.Trim()
        Try
            ' An exception during the scan ends in False, the same result as a font that is not
            ' found.
            Using fontsKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion\Fonts")
                ' Mono has no Windows font registry: there an installed family is accepted
                If fontsKey Is Nothing Then Return FontFamily.Families.Any(Function(f) f.Name = fontFamilyName)

                For Each fontValueName As String In fontsKey.GetValueNames()
                    ' Registry names can be like: "Tahoma (TrueType)" or "Tahoma Italic (TrueType)".
                    ' They often start with the family name. Check if it starts with our family.

                    If fontValueName.StartsWith(fontFamilyName, StringComparison.OrdinalIgnoreCase) Then
                        ' TryCast turns non-string registry values into Nothing, and those entries
                        ' are skipped.
                        Dim fontFileName As String = TryCast(fontsKey.GetValue(fontValueName), String)
                        If Not String.IsNullOrWhiteSpace(fontFileName) Then
                            ' GetExtension works both on a bare file name and on a full path, as
                            ' registry values can hold either.
                            Dim ext = Path.GetExtension(fontFileName).ToLowerInvariant()
                            If ext = ".ttf" OrElse ext = ".ttc" OrElse ext = ".otf" Then
                                Return True
                            End If
                        End If
                    End If
                Next
            End Using
        Catch
            Exceptions("Exception checking if font is TrueType: " & Err.Description, True)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Runs under objLogLock so session logging cannot write to a file while it is being deleted;
    ''' files last written more than intLogsTTLWeeks × 7 days ago are removed, for example more than
    ''' 28 days ago when the setting is 4.
    ''' </summary>
    Public Sub PurgeOldLogFiles()

        SyncLock objLogLock

            Dim intPurgeDays As Integer = intLogsTTLWeeks * 7

            Try

                ' Exit Sub inside SyncLock still releases the lock.
                If Not Directory.Exists(strLogsDirectory) Then Exit Sub
                For Each strFile As String In Directory.GetFiles(strLogsDirectory)

                    ' Treat both legacy .log files and tracked message logs (MESSAGE_ID.Bin) as purge candidates
                    Dim isTPack As Boolean = String.Equals(Path.GetExtension(strFile), ".Bin", StringComparison.Ordinal) AndAlso IsValidMessageId(Path.GetFileNameWithoutExtension(strFile))
                    ' With intLogsTTLWeeks at 0 the cutoff is the current time, so every matching
                    ' file written before now is a candidate.
                    If File.GetLastWriteTime(strFile) < Now.AddDays(-intPurgeDays) Then
                        ' Both extension checks are case-sensitive: ".log" must be lower case, and
                        ' ".Bin" files also need a name that IsValidMessageId accepts.
                        If strFile.EndsWith(".log") OrElse isTPack Then
                            File.Delete(strFile)
                        End If
                    End If
                Next strFile

            Catch
                Exceptions("[Globals.PurgeOldLogFiles] " & Err.Description, True)
            End Try

        End SyncLock

    End Sub

    ''' <summary>
    ''' Starts from an invalid result with range 1000; any non-empty text from ValidateGridSquare
    ''' for either square returns that default unchanged, otherwise both squares are turned into
    ''' latitude and longitude and the spherical law of cosines gives distance and initial bearing.
    ''' </summary>
    Public Function RangeAndBearing(ByVal strFromGridSquare As String, ByVal strToGridSquare As String) As RangeBearing

        Dim objResult As New RangeBearing

        Try
            objResult.intRange = 1000
            objResult.intBearing = 0
            objResult.blnValid = False

            If ValidateGridSquare(strFromGridSquare) <> "" Then
                Return objResult
            End If

            If ValidateGridSquare(strToGridSquare) <> "" Then
                Return objResult
            End If


            Dim objFrom As LatitudeLongitude = GridSquareToLatitudeLongitude(strFromGridSquare)
            Dim objTo As LatitudeLongitude = GridSquareToLatitudeLongitude(strToGridSquare)
            Dim dblFromLatitude As Double = objFrom.dblLatitude
            Dim dblFromLongitude As Double = objFrom.dblLongitude
            Dim dblToLatitude As Double = objTo.dblLatitude
            ' The longitude difference is folded into -180..180; from -170 to 170 the raw
            ' difference of 340 becomes -20, so the shorter way around is used.
            Dim dblToLongitude As Double = objTo.dblLongitude - dblFromLongitude
            If dblToLongitude < -180 Then
                dblToLongitude += 360
            ElseIf dblToLongitude > 180 Then
                dblToLongitude -= 360
            End If

            Dim dblDistance As Double
            Const RadianFactor As Double = Math.PI / 180.0
            ' In FORTRAN: R = SIN(RLATa)*SIN(RLATb)+COS(RLATa)*COS(RLATb)*COS(RLONa - RLONb)
            dblDistance = Math.Sin(dblFromLatitude * RadianFactor) * Math.Sin(dblToLatitude * RadianFactor) +
                Math.Cos(dblFromLatitude * RadianFactor) * Math.Cos(dblToLatitude * RadianFactor) * Math.Cos(dblToLongitude * RadianFactor)

            ' Convert radians to nautical miles, then to kilometers: theta = 3437.7467707849396 * Atan((1d0 - R*R)**.5 / R)
            Dim dblTheta As Double
            ' R is the cosine of the central angle; for R above zero Atan gives the angle
            ' directly, and the Else branch handles angles of 90 degrees or more.
            If dblDistance > 0 Then
                dblTheta = 3437.7467707849396 * Math.Atan(Math.Sqrt(1 - dblDistance ^ 2) / dblDistance)
            Else
                ' For R = -0.5 (120 degrees) Atan gives 60 degrees, π/2 minus that is 30 degrees,
                ' plus 90 is 120, and times 60 arc minutes per degree gives 7200 nautical miles,
                ' the same unit the first branch produces.
                dblTheta = 60 * (90 + (180 / Math.PI) * (Math.PI / 2 - Math.Atan(Math.Sqrt(1 - dblDistance ^ 2) / -dblDistance)))
            End If
            ' One degree of arc, 60 nautical miles, becomes 111.09 here.
            dblTheta = 1.8515 * dblTheta
            ' Compute bearing
            ' In FORTRAN: X1 = COS(RLATa)*TAN(RLATb) - SIN(RLATa)*COS(RLONa - RLONb)
            ' In FORTRAN: Bearing = (180/PI)*ATAN2(SIN(RLONa - RLONb), X1)
            ' Assume 0 < Latitude < 90 (Northern Hemisphere only)
            Dim dblTan As Double = Math.Cos(dblFromLatitude * RadianFactor) * Math.Tan(dblToLatitude * RadianFactor) -
                                   Math.Sin(dblFromLatitude * RadianFactor) * Math.Cos(dblToLongitude * RadianFactor)
            ' Atan2 returns -180..180; negative results are moved into 0..360 on the next line.
            Dim dblBearing As Double = (180 / Math.PI) * Math.Atan2(Math.Sin(dblToLongitude * RadianFactor), dblTan)
            If dblBearing < 0 Then dblBearing = 360 + dblBearing

            objResult.dblRange = dblTheta
            objResult.dblBearing = dblBearing
            objResult.intRange = CInt(dblTheta)
            ' CInt rounds to the nearest integer, so a bearing of 359.6 is reported as 360 in
            ' intBearing while dblBearing keeps the exact value.
            objResult.intBearing = CInt(dblBearing)
            objResult.blnValid = True

        Catch
            ' On an exception all ranges and bearings are zeroed and blnValid stays False.
            objResult.dblRange = 0
            objResult.dblBearing = 0
            objResult.intRange = 0
            objResult.intBearing = 0
        End Try

        Return objResult

    End Function
    ''' <summary>
    ''' Measures from GetOurPosition to the converted target square through the latitude/longitude
    ''' overload below, so the grid-square validation of the string overload is not applied.
    ''' </summary>
    Public Function RangeAndBearing(ByVal strToGridSquare As String) As RangeBearing
        Return RangeAndBearing(GetOurPosition(), GridSquareToLatitudeLongitude(strToGridSquare))
    End Function
    ''' <summary>
    ''' Same distance and bearing math as the grid-square overload, working directly on coordinates;
    ''' a thrown exception leaves zero range and bearing.
    ''' </summary>
    Public Function RangeAndBearing(ByVal objFrom As LatitudeLongitude, ByVal objTo As LatitudeLongitude) As RangeBearing

        Dim objResult As New RangeBearing

        Try
            objResult.intRange = 1000
            objResult.intBearing = 0
            Dim dblFromLatitude As Double = objFrom.dblLatitude
            Dim dblFromLongitude As Double = objFrom.dblLongitude
            Dim dblToLatitude As Double = objTo.dblLatitude
            Dim dblToLongitude As Double = objTo.dblLongitude - dblFromLongitude
            If dblToLongitude < -180 Then
                dblToLongitude += 360
            ElseIf dblToLongitude > 180 Then
                dblToLongitude -= 360
            End If

            Dim dblDistance As Double
            Const RadianFactor As Double = Math.PI / 180.0
            ' In FORTRAN: R = SIN(RLATa)*SIN(RLATb)+COS(RLATa)*COS(RLATb)*COS(RLONa - RLONb)
            dblDistance = Math.Sin(dblFromLatitude * RadianFactor) * Math.Sin(dblToLatitude * RadianFactor) +
                Math.Cos(dblFromLatitude * RadianFactor) * Math.Cos(dblToLatitude * RadianFactor) * Math.Cos(dblToLongitude * RadianFactor)

            ' Convert radians to nautical miles, then to kilometers: theta = 3437.7467707849396 * Atan((1d0 - R*R)**.5 / R)
            Dim dblTheta As Double
            If dblDistance > 0 Then
                dblTheta = 3437.7467707849396 * Math.Atan(Math.Sqrt(1 - dblDistance ^ 2) / dblDistance)
            Else
                dblTheta = 60 * (90 + (180 / Math.PI) * (Math.PI / 2 - Math.Atan(Math.Sqrt(1 - dblDistance ^ 2) / -dblDistance)))
            End If
            dblTheta = 1.8515 * dblTheta
            ' Compute bearing
            ' In FORTRAN: X1 = COS(RLATa)*TAN(RLATb) - SIN(RLATa)*COS(RLONa - RLONb)
            ' In FORTRAN: Bearing = (180/PI)*ATAN2(SIN(RLONa - RLONb), X1)
            ' Assume 0 < Latitude < 90 (Northern Hemisphere only)
            Dim dblTan As Double = Math.Cos(dblFromLatitude * RadianFactor) * Math.Tan(dblToLatitude * RadianFactor) -
                                   Math.Sin(dblFromLatitude * RadianFactor) * Math.Cos(dblToLongitude * RadianFactor)
            Dim dblBearing As Double = (180 / Math.PI) * Math.Atan2(Math.Sin(dblToLongitude * RadianFactor), dblTan)
            If dblBearing < 0 Then dblBearing = 360 + dblBearing
            objResult.dblRange = dblTheta
            objResult.dblBearing = dblBearing
            objResult.intRange = CInt(dblTheta)
            objResult.intBearing = CInt(dblBearing)
            objResult.blnValid = True
        Catch
            objResult.dblRange = 0
            objResult.dblBearing = 0
            objResult.intRange = 0
            objResult.intBearing = 0
        End Try

        Return objResult

    End Function


    ''' <summary>
    ''' Only dates that IsDate accepts and that contain two slashes are changed; "1/2/2020 13:05"
    ''' becomes "2020/1/2 13:05", while a first part above 12, such as a day-first or year-first
    ''' date, is returned as given.
    ''' </summary>
    Public Function ReformatDate(ByVal strSource As String) As String

        strSource = Trim(strSource)

        'dash separated dates (11-23-20, 28-Jun-2020) are returned unchanged
        'slash separated dates: 1/1/2020 7:30:31 AM - the first part can be:
        ' 1. The month with the rest being day and year: 1/2/20 7:30:31 AM
        ' 2. Day first: 13/1/2020 7:30:31 AM
        ' 3. Year first: 2020/1/15 7:30:31 AM

        If IsDate(strSource) Then
            ' If the first part is <=12 assume mm/dd/yyyy and reorder to yyyy/mm/dd - if >12 return it unchanged
            Dim arrSource() As String = strSource.Split("/")
            ' Dash-separated dates give fewer than three parts when split on "/", so they are
            ' returned unchanged here.
            If arrSource.Length < 3 Then Return strSource
            If CLng(arrSource(0)) > 12 Then
                Return strSource
            Else
                'handle 1/2/2020 7:30:31 AM)
                Dim arrTest() As String = arrSource(2).Split(" ")
                ' A date with no time part gets an empty second element, so "3/4/2021" becomes
                ' "2021/3/4 " and the Trim removes the trailing space.
                If UBound(arrTest) = 0 Then ReDim Preserve arrTest(1)
                Return Trim(arrTest(0) & "/" & arrSource(0) & "/" & arrSource(1) & " " & arrTest(1))
            End If
        Else
            Return strSource
        End If

    End Function
    ''' <summary>
    ''' Despite its name, returns whole kilometers when blnDistanceMiles is False and converted
    ''' miles only when it is True; both are rounded by CInt.
    ''' </summary>
    Public Function ConvertToMiles(dblKm As Double) As Integer
        If blnDistanceMiles Then
            Return CInt(dblKm * dblKmToMiles)
        Else
            Return CInt(dblKm)
        End If
    End Function

    Public Sub MainForeground()
        DialogForeground(objMain)
    End Sub
    ''' <summary>
    ''' Called off the UI thread, it re-posts itself with BeginInvoke and returns before the window
    ''' is raised, doing nothing if the handle is not yet created; on the UI thread it shows and
    ''' restores the form and toggles TopMost to bring it to the front without leaving it always on
    ''' top.
    ''' </summary>
    Public Sub DialogForeground(objDialog As Form)

        ' makes the specified window the topmost window until it is redefined as such

        If objDialog Is Nothing Then Exit Sub

        If objDialog.InvokeRequired Then
            Try
                If objDialog.IsHandleCreated Then objDialog.BeginInvoke(New MethodInvoker(Sub() DialogForeground(objDialog)))
            Catch
            End Try
        Else
            Try
                objDialog.Show()
                If objDialog.WindowState = FormWindowState.Minimized Then objDialog.WindowState = FormWindowState.Normal
                objDialog.TopMost = True
                objDialog.TopMost = False
            Catch
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Marshals itself onto objMain's thread with a blocking Invoke, then closes the current
    ''' session only if it is active and blnCloseSession is True, clears objSession, and starts a
    ''' new one through the menu's click handler; every failure is swallowed.
    ''' </summary>
    Public Sub RestartSession(Optional blnCloseSession As Boolean = True)

        If objMain IsNot Nothing AndAlso Not objMain.IsDisposed AndAlso objMain.InvokeRequired Then
            Try
                If objMain.IsHandleCreated Then
                    objMain.Invoke(New MethodInvoker(Sub() RestartSession(blnCloseSession)))
                End If
            Catch
            End Try
            Return
        End If

        Try
            If objSession IsNot Nothing Then
                If objSession.Active AndAlso blnCloseSession Then
                    objSession.CloseSession()
                End If
                objSession = Nothing
            End If

            ' PerformClick runs the Start Session menu handler exactly as a user click would.
            If objMain IsNot Nothing Then objMain.mnuStartSession.PerformClick()

        Catch
        End Try

    End Sub
    ''' <summary>
    ''' Splits on both ';' and space, dropping empties, so "a@x; b@y" yields two addresses; it
    ''' returns the post-office server name of the first known contact whose server FindMailServer
    ''' resolves, not the address itself, and "" when none qualifies.
    ''' </summary>
    Public Function CheckAddressesForServer(strAddresses As String) As String

        ' Checks addresses in string and returns the first one that supports the specified server

        Dim arrAddresses() As String = strAddresses.Split("; ".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
        If arrAddresses.Length > 0 Then
            Dim objContactEntry As ContactEntry
            For Each strAddress As String In arrAddresses
                objContactEntry = objExpressDatabase.FindContact(strAddress)
                If objContactEntry IsNot Nothing Then
                    If objContactEntry.strPostOfficeServer <> "" Then
                        If FindMailServer(objContactEntry.strPostOfficeServer) IsNot Nothing Then
                            Return objContactEntry.strPostOfficeServer
                        End If
                    End If
                End If
            Next strAddress
        End If

        Return ""

    End Function
    ''' <summary>
    ''' Same scan as CheckAddressesForServer, except that the contact's server must resolve through
    ''' FindP2PServer.
    ''' </summary>
    Public Function CheckAddressesForP2P(strAddresses As String) As String

        ' Checks addresses in string and returns the first one that supports the specified server

        Dim arrAddresses() As String = strAddresses.Split("; ".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
        If arrAddresses.Length > 0 Then
            Dim objContactEntry As ContactEntry
            For Each strAddress As String In arrAddresses
                objContactEntry = objExpressDatabase.FindContact(strAddress)
                If objContactEntry IsNot Nothing Then
                    If objContactEntry.strPostOfficeServer <> "" Then
                        If FindP2PServer(objContactEntry.strPostOfficeServer) IsNot Nothing Then
                            Return objContactEntry.strPostOfficeServer
                        End If
                    End If
                End If
            Next strAddress
        End If

        Return ""

    End Function

    ''' <summary>
    ''' Expects "day, dd Mon yyyy hh:mm:ss zone"; a placeholder day is added when there is no comma
    ''' so the fields keep their positions, and the time is shifted by the zone offset, so "-0500"
    ''' adds five hours and "+0130" subtracts one hour thirty.
    ''' </summary>
    Public Function RFC822DateToDate(ByVal sDate As String) As DateTime

        If Not sDate.IndexOf(",") >= 0 Then sDate = "---, " & sDate
        Dim sMonths As String = "   JANFEBMARAPRMAYJUNJULAUGSEPOCTNOVDEC"
        Dim arrDate() As String = sDate.Split(" ")
        Dim intMonth As Integer
        Dim intHourOffset As Integer = 0, intMinuteOffset As Integer = 0
        Dim blnOffsetDirectionPlus As Boolean = True

        Try
            ' The month string begins with three spaces so that IndexOf divided by 3 gives JAN = 1
            ' through DEC = 12; an unknown month gives -1 \ 3 = 0, which the next check rejects.
            intMonth = sMonths.IndexOf(arrDate(2).ToUpper) \ 3
            If intMonth < 1 Then
                ' If the month is bogus return a null value (we return "now")
                Return DateTime.UtcNow
            End If

            ' Rebuilds the parts as year/month/day plus time before CDate parses them.
            Dim dtDate As Date = CDate(arrDate(3) & "/" & intMonth & "/" & arrDate(1) & " " & arrDate(4))
            Select Case arrDate(5)
                ' These zone names leave both offsets at zero, so the parsed time is returned
                ' unshifted.
                Case "UT", "GMT", "Z"
                Case "A"
                    intHourOffset = 1
                Case "M"
                    intHourOffset = 12
                Case "N"
                    blnOffsetDirectionPlus = False
                    intHourOffset = 1
                Case "Y"
                    blnOffsetDirectionPlus = False
                    intHourOffset = 12
                Case "EDT"
                    intHourOffset = 4
                Case "EST", "CDT"
                    intHourOffset = 5
                Case "CST", "MDT"
                    intHourOffset = 6
                Case "MST", "PDT"
                    intHourOffset = 7
                Case "PST"
                    intHourOffset = 8
                Case Else
                    ' Numeric zones must have the form sign, two hour digits, two minute digits; a
                    ' leading "-" keeps the direction as add, while any other first character
                    ' makes it subtract.
                    If arrDate(5).Substring(0, 1) <> "-" Then blnOffsetDirectionPlus = False
                    intHourOffset = CInt(arrDate(5).Substring(1, 2))
                    intMinuteOffset = CInt(arrDate(5).Substring(3, 2))
            End Select

            If blnOffsetDirectionPlus Then
                dtDate = dtDate.AddHours(intHourOffset)
                dtDate = dtDate.AddMinutes(intMinuteOffset)
            Else
                dtDate = dtDate.AddHours(-intHourOffset)
                dtDate = dtDate.AddMinutes(-intMinuteOffset)
            End If

            Return dtDate

        Catch
            ' Any missing field, bad number or unparsable date ends here and returns the current
            ' UTC time instead of raising an error.
            Return DateTime.UtcNow

        End Try

    End Function
    ''' <summary>
    ''' Builds the whole file text under objGridSquaresLock and writes it after releasing the lock,
    ''' replacing any existing file; the path is plain concatenation, so strDataDirectory needs a
    ''' trailing separator.
    ''' </summary>
    Public Sub SaveGridSquares()

        ' Copies grid square information from dictionary to disk file "Grid Squares.txt" in data directory

        Dim objOutput As New StringBuilder

        SyncLock objGridSquaresLock
            For Each strCallSign As String In dicGridSquares.Keys
                Dim strGridSquare As String = dicGridSquares(strCallSign)
                objOutput.Append(strCallSign & " " & strGridSquare & vbCrLf)
            Next strCallSign
        End SyncLock

        Try
            My.Computer.FileSystem.WriteAllText(strDataDirectory & "Grid Squares.txt", objOutput.ToString, False)
        Catch
            MsgBox("Unable to create Grid Squares.txt: " & Err.Description)
        End Try

        Thread.Sleep(100)

    End Sub

End Module
