Option Compare Text

Imports System.IO
Imports Microsoft.Win32

' Globals members: the channel list filters, the packet TNC queues and small helpers.
Partial Public Module Globals

    ' Channel list filters (ChannelsFilter, ChannelsSelector); each default lies inside its control's range
    Public intMinimumPathQuality As Integer = 0
    Public intMaximumPathRange As Integer = 20000
    Public intLowerFrequencyLimit As Integer = 1
    Public intUpperFrequencyLimit As Integer = 500
    Public blnHourlyChannelsOnly As Boolean = False
    Public dttChannelsUpdated As Date
    Public enmServiceType As ServiceType = ServiceType.Amateur
    Public strITSHFBCDirectory As String = ""

    ' Text from the packet host threads to the packet session window
    Public quePacketTNCEvents As Queue = Queue.Synchronized(New Queue)
    Public quePacketTNCStatus As Queue = Queue.Synchronized(New Queue)

    ' Removes the double quotes from an argument sent to the server; line breaks become spaces unless blnLineBreaksToSpaces is False
    Public Function CleanArg(strArg As String, Optional blnLineBreaksToSpaces As Boolean = True) As String
        If strArg Is Nothing Then Return ""
        strArg = strArg.Replace("""", "")
        If blnLineBreaksToSpaces Then strArg = strArg.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")
        Return strArg.Trim
    End Function

    ' A message ID as a file name: letters, digits, "_" and "-" only
    Public Function CleanMID(strMessageId As String) As String
        Dim sbMID As New System.Text.StringBuilder
        For Each chrMID As Char In If(strMessageId, "")
            If Char.IsLetterOrDigit(chrMID) OrElse chrMID = "_"c OrElse chrMID = "-"c Then sbMID.Append(chrMID)
        Next
        Return sbMID.ToString
    End Function

    ' A B2 message ID: 1 to 12 letters, digits or "_"
    Public Function IsValidMessageId(strMessageId As String) As Boolean
        If String.IsNullOrEmpty(strMessageId) OrElse strMessageId.Length > 12 Then Return False
        Return CleanMID(strMessageId) = strMessageId AndAlso Not strMessageId.Contains("-")
    End Function

    ' Removes control characters from a header value
    Public Function RemoveControl(strText As String) As String
        Dim sbText As New System.Text.StringBuilder
        For Each chrText As Char In If(strText, "")
            If Not Char.IsControl(chrText) Then sbText.Append(chrText)
        Next
        Return sbText.ToString
    End Function

    ' "Inbox (3)" -> "Inbox"
    Public Function RemoveFolderCount(strFolder As String) As String
        Dim intPtr As Integer = strFolder.LastIndexOf(" (")
        If intPtr > 0 AndAlso strFolder.EndsWith(")") Then Return strFolder.Substring(0, intPtr)
        Return strFolder
    End Function

    ' The file name after the last folder separator
    Public Function StripFolder(strPath As String) As String
        Return strPath.Substring(strPath.LastIndexOfAny({"\"c, "/"c}) + 1)
    End Function

    Public Function LocSourceToString(enmLocSource As LocationSource) As String
        Return enmLocSource.ToString
    End Function

    Public Function FormatDateEx(ByVal dttDate As Date) As String
        If dttDate = New Date Then Return "(never)"
        Return Format(dttDate, "yyyy\/MM\/dd HH\:mm\:ss")
    End Function

    Public Sub FormDataDebug(strText As String)
        If blnDebugFormData Then EventsLog("FormData: " & strText)
    End Sub

    ' Maidenhead locator of six characters; a leading "*" marks an error
    Public Function LatitudeLongitudeToGridSquare(dblLatitude As Double, dblLongitude As Double) As String
        If dblLatitude < -90 OrElse dblLatitude > 90 OrElse dblLongitude < -180 OrElse dblLongitude > 180 Then
            Return "*Latitude or longitude out of range"
        End If
        Dim dblLon As Double = Math.Min(dblLongitude + 180, 359.99999)
        Dim dblLat As Double = Math.Min(dblLatitude + 90, 179.99999)
        Return Chr(65 + CInt(Int(dblLon / 20))) & Chr(65 + CInt(Int(dblLat / 10))) &
            CInt(Int((dblLon Mod 20) / 2)).ToString & CInt(Int(dblLat Mod 10)).ToString &
            Chr(65 + CInt(Int((dblLon Mod 2) * 12))) & Chr(65 + CInt(Int((dblLat Mod 1) * 24)))
    End Function

    ' Adds a block to a reader's input queue unless the queued bytes would pass intMaxQueuedP2PInputBytes
    Public Function TryEnqueueBoundedP2PInput(queInput As Queue, bytData() As Byte) As Boolean
        SyncLock queInput.SyncRoot
            Dim intQueued As Integer = bytData.Length
            For Each objItem As Object In queInput
                If TypeOf objItem Is Byte() Then intQueued += CType(objItem, Byte()).Length
            Next
            If intQueued > intMaxQueuedP2PInputBytes Then Return False
            queInput.Enqueue(bytData)
        End SyncLock
        Return True
    End Function

    ' Column widths as "w1,w2,..."
    Public Function SaveColumnWidths(grdGrid As DataGridView) As String
        Dim lstWidths As New List(Of String)
        For Each objColumn As DataGridViewColumn In grdGrid.Columns
            lstWidths.Add(objColumn.Width.ToString)
        Next
        Return String.Join(",", lstWidths)
    End Function

    Public Sub RestoreColumnWidths(grdGrid As DataGridView, strWidths As String)
        Dim strParts() As String = strWidths.Split(","c)
        For intIndex As Integer = 0 To Math.Min(strParts.Length, grdGrid.Columns.Count) - 1
            Dim intWidth As Integer
            If Integer.TryParse(strParts(intIndex), intWidth) AndAlso intWidth > 0 Then grdGrid.Columns(intIndex).Width = intWidth
        Next
    End Sub

    ' Registers strProgram as the program that opens files of type strExtension for this user
    Public Sub SetFileAssociation(strExtension As String, strFileType As String, strProgram As String)
        Try
            Registry.CurrentUser.CreateSubKey("Software\Classes\" & strExtension).SetValue("", strFileType)
            Registry.CurrentUser.CreateSubKey("Software\Classes\" & strFileType & "\shell\open\command").SetValue("", """" & strProgram & """ ""%1""")
        Catch ex As Exception
            Exceptions("[SetFileAssociation] " & ex.Message, True)
        End Try
    End Sub

    ' The open command registered for strExtension, or ""
    Public Function GetFileOpenAssociation(strExtension As String) As String
        Try
            Dim objKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(strExtension)
            If objKey Is Nothing OrElse objKey.GetValue("") Is Nothing Then Return ""
            objKey = Registry.ClassesRoot.OpenSubKey(objKey.GetValue("").ToString & "\shell\open\command")
            If objKey Is Nothing OrElse objKey.GetValue("") Is Nothing Then Return ""
            Return objKey.GetValue("").ToString
        Catch
            Return ""
        End Try
    End Function

    ' The folders and files with one of the extensions under strFolder, folders first; folders named in aryExclude are left out
    Public Function MakeFileTree(strFolder As String, aryExtensions() As String, aryExclude() As String, blnIncludeEmptyFolders As Boolean) As List(Of FileDescriptor)
        Dim lstFiles As New List(Of FileDescriptor)
        If Not Directory.Exists(strFolder) Then Return lstFiles
        If Not strFolder.EndsWith("\") Then strFolder &= "\"
        For Each strSubFolder As String In Directory.GetDirectories(strFolder)
            Dim strName As String = StripFolder(strSubFolder)
            If aryExclude IsNot Nothing AndAlso aryExclude.Contains(strName, StringComparer.OrdinalIgnoreCase) Then Continue For
            Dim objFolder As New FileDescriptor With {.FullPath = strSubFolder & "\", .Name = strName, .Text = strName, .Folder = True}
            objFolder.lstFiles = MakeFileTree(objFolder.FullPath, aryExtensions, aryExclude, blnIncludeEmptyFolders)
            If objFolder.lstFiles.Count > 0 OrElse blnIncludeEmptyFolders Then lstFiles.Add(objFolder)
        Next
        For Each strFile As String In Directory.GetFiles(strFolder)
            Dim strType As String = Path.GetExtension(strFile).TrimStart("."c)
            If aryExtensions.Contains(strType, StringComparer.OrdinalIgnoreCase) Then
                lstFiles.Add(New FileDescriptor With {.FullPath = strFile, .Name = Path.GetFileName(strFile), .Type = strType, .Text = Path.GetFileNameWithoutExtension(strFile)})
            End If
        Next
        Return lstFiles
    End Function

    ' Finds a template by file name in the callsign's, the global and the standard templates, in that order; a path that exists is used as given
    Public Function FindTemplateFile(strFileName As String) As FileDescriptor
        If File.Exists(strFileName) Then Return New FileDescriptor With {.FullPath = strFileName, .Name = StripFolder(strFileName), .Type = Path.GetExtension(strFileName).TrimStart("."c), .Text = Path.GetFileNameWithoutExtension(StripFolder(strFileName))}
        If Not strFileName.Contains(".") Then strFileName &= ".txt"
        For Each strFolder As String In {strExecutionDirectory & CallsignAndQualifier() & "\Templates\", strGlobalTemplatesDirectory, strStandardTemplatesDirectory}
            If strFolder = "" OrElse Not Directory.Exists(strFolder) Then Continue For
            Dim strFound() As String = Directory.GetFiles(strFolder, strFileName, SearchOption.AllDirectories)
            If strFound.Length > 0 Then
                Return New FileDescriptor With {.FullPath = strFound(0), .Name = Path.GetFileName(strFound(0)), .Type = Path.GetExtension(strFound(0)).TrimStart("."c), .Text = Path.GetFileNameWithoutExtension(strFound(0))}
            End If
        Next
        Return Nothing
    End Function

    ' strCombined is the full path of strRelative under strRoot; False when it would lie outside strRoot
    Public Function TryResolveContainedUpdatePath(strRoot As String, strRelative As String, ByRef strCombined As String) As Boolean
        strCombined = ""
        Try
            Dim strFullRoot As String = Path.GetFullPath(strRoot.Replace("\"c, "/"c))
            If Not strFullRoot.EndsWith(Path.DirectorySeparatorChar) Then strFullRoot &= Path.DirectorySeparatorChar
            Dim strFull As String = Path.GetFullPath(Path.Combine(strFullRoot, strRelative.Replace("\"c, "/"c).TrimStart("/"c)))
            If Not (strFull & Path.DirectorySeparatorChar).StartsWith(strFullRoot, StringComparison.OrdinalIgnoreCase) Then Return False
            strCombined = strFull
            Return True
        Catch
            Return False
        End Try
    End Function

    ' Counterpart of the five-argument RestoreFormPosition: "top;left;width;height" under [strSectionName] strItemName
    Public Sub SaveFormPosition(objForm As Form, strSectionName As String, strItemName As String)
        If objForm.WindowState = FormWindowState.Normal AndAlso objINIFile IsNot Nothing Then
            objINIFile.WriteString(strSectionName, strItemName, objForm.Top.ToString & ";" & objForm.Left.ToString & ";" & objForm.Width.ToString & ";" & objForm.Height.ToString)
        End If
    End Sub

    ' The files of type strExtension in strFolder (and its subfolders when blnRecursive)
    Public Function GetFileList(strFolder As String, strExtension As String, blnRecursive As Boolean) As List(Of FileEntry)
        Dim lstFiles As New List(Of FileEntry)
        If Not Directory.Exists(strFolder) Then Return lstFiles
        For Each strFile As String In Directory.GetFiles(strFolder, "*" & strExtension, If(blnRecursive, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly))
            lstFiles.Add(New FileEntry With {.strFullFileName = strFile, .strDisplayName = Path.GetFileNameWithoutExtension(strFile), .strFolder = Path.GetDirectoryName(strFile), .strExtension = Path.GetExtension(strFile)})
        Next
        Return lstFiles
    End Function

    ' The items of strInput up to strTerminator, split at strSeparator and trimmed; empty items are dropped
    Public Function ParseList(strInput As String, strSeparator As String, strTerminator As String) As List(Of String)
        Dim intEnd As Integer = strInput.IndexOf(strTerminator)
        If intEnd >= 0 Then strInput = strInput.Substring(0, intEnd)
        Return strInput.Split({strSeparator}, StringSplitOptions.None).Select(Function(s) s.Trim).Where(Function(s) s <> "").ToList
    End Function

    ' A received attachment name as a plain file name in this folder: no folders, no characters a file name can't hold
    Public Function SanitizeReceivedAttachmentFileName(strFileName As String) As String
        Dim strName As String = StripFolder(If(strFileName, "").Trim)
        For Each chrBad As Char In Path.GetInvalidFileNameChars.Concat(":*?""<>|\/".ToCharArray)
            strName = strName.Replace(chrBad, "_"c)
        Next
        strName = strName.Trim.TrimEnd("."c)
        If strName = "" OrElse strName = "." OrElse strName = ".." Then strName = "attachment"
        If strName.Length > intMaximumReceivedAttachmentFileNameLength Then strName = strName.Substring(0, intMaximumReceivedAttachmentFileNameLength)
        Return strName
    End Function

    ' A copy of objImage drawn at objSize (inside it, keeping the proportions, when blnPreserveAspectRatio); Nothing on failure
    Public Function ResizeImage(objImage As Image, objSize As Size, blnPreserveAspectRatio As Boolean) As Image
        Try
            Dim intWidth As Integer = objSize.Width
            Dim intHeight As Integer = objSize.Height
            If blnPreserveAspectRatio Then
                Dim dblScale As Double = Math.Min(objSize.Width / objImage.Width, objSize.Height / objImage.Height)
                intWidth = CInt(objImage.Width * dblScale)
                intHeight = CInt(objImage.Height * dblScale)
            End If
            Dim objNew As New Bitmap(Math.Max(1, intWidth), Math.Max(1, intHeight))
            Using objGraphics As Graphics = Graphics.FromImage(objNew)
                objGraphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                objGraphics.DrawImage(objImage, 0, 0, objNew.Width, objNew.Height)
            End Using
            Return objNew
        Catch ex As Exception
            Exceptions("[ResizeImage] " & ex.Message, True)
            Return Nothing
        End Try
    End Function

    ' The position in a message's X-Location header, "47.500000N, 122.250000W (GPS)" as MyLocation writes it
    ' (minutes as in "47-30.00N" are read too); Nothing when the header holds none
    Public Function ParseHeaderLocation(objMessage As Message, blnReportErrors As Boolean) As LatitudeLongitude
        Dim strLocation As String = If(objMessage.Location, "").Trim
        If strLocation = "" Then Return Nothing
        Dim objMatch As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(strLocation,
            "^(\d+(?:\.\d+)?)(?:-(\d+(?:\.\d+)?))?\s*([NS])\s*,?\s*(\d+(?:\.\d+)?)(?:-(\d+(?:\.\d+)?))?\s*([EW])\s*(?:\((.*)\))?", Text.RegularExpressions.RegexOptions.IgnoreCase)
        If Not objMatch.Success Then
            If blnReportErrors Then Exceptions("[ParseHeaderLocation] Unreadable location: " & strLocation, False)
            Return Nothing
        End If
        Dim objInvariant As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Dim objLocation As New LatitudeLongitude(True)
        objLocation.dblLatitude = Double.Parse(objMatch.Groups(1).Value, objInvariant) + If(objMatch.Groups(2).Success, Double.Parse(objMatch.Groups(2).Value, objInvariant) / 60, 0)
        objLocation.dblLongitude = Double.Parse(objMatch.Groups(4).Value, objInvariant) + If(objMatch.Groups(5).Success, Double.Parse(objMatch.Groups(5).Value, objInvariant) / 60, 0)
        If objMatch.Groups(3).Value.ToUpper = "S" Then objLocation.dblLatitude = -objLocation.dblLatitude
        If objMatch.Groups(6).Value.ToUpper = "W" Then objLocation.dblLongitude = -objLocation.dblLongitude
        If Math.Abs(objLocation.dblLatitude) > 90 OrElse Math.Abs(objLocation.dblLongitude) > 180 Then objLocation.blnValid = False
        Select Case objMatch.Groups(7).Value.Trim.ToLower
            Case "gps" : objLocation.enmLocSource = LocationSource.GPS
            Case "specified" : objLocation.enmLocSource = LocationSource.Specified
            Case "grid square" : objLocation.enmLocSource = LocationSource.GridSquare
        End Select
        Return objLocation
    End Function

    ' The version of the standard forms in the Standard Templates folder, as the first line of its
    ' "Standard_Forms_Version.dat" gives it; "0.0.0.0" when the folder has none
    Public Function DetermineStandardFormsVersion() As String
        Dim strVersionFile As String = strStandardTemplatesDirectory & "Standard_Forms_Version.dat"
        Try
            If File.Exists(strVersionFile) Then strStandardFormsVersion = File.ReadAllLines(strVersionFile)(0).Trim
        Catch ex As Exception
            Exceptions("[DetermineStandardFormsVersion] " & ex.Message, True)
        End Try
        If strStandardFormsVersion = "" Then Return "0.0.0.0"
        Return strStandardFormsVersion
    End Function

    ' Unpacks the downloaded standard forms into the Standard Templates folder, dating each file dttFileDate; returns "" or the error
    Public Function ExtractStandardForms(strZipFile As String, dttFileDate As Date) As String
        Try
            Using objZip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(strZipFile)
                For Each objEntry As Ionic.Zip.ZipEntry In objZip
                    objEntry.Extract(strStandardTemplatesDirectory, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
                    Dim strFile As String = Path.Combine(strStandardTemplatesDirectory, objEntry.FileName)
                    If Not objEntry.IsDirectory AndAlso File.Exists(strFile) Then File.SetLastWriteTimeUtc(strFile, dttFileDate)
                Next
            End Using
            Return ""
        Catch ex As Exception
            Exceptions("[ExtractStandardForms] " & ex.Message, True)
            Return ex.Message
        End Try
    End Function

    ' Adds text to a session window; in a peer-to-peer session only the last intMaxP2PSessionDisplayCharacters characters are kept
    Public Sub AppendBoundedP2PSessionText(txtSession As TextBoxBase, strText As String, blnPeerToPeer As Boolean)
        txtSession.AppendText(strText)
        If blnPeerToPeer AndAlso txtSession.TextLength > intMaxP2PSessionDisplayCharacters Then
            txtSession.Text = txtSession.Text.Substring(txtSession.TextLength - intMaxP2PSessionDisplayCharacters)
            txtSession.SelectionStart = txtSession.TextLength
            txtSession.ScrollToCaret()
        End If
    End Sub

End Module
