Option Compare Text
Option Strict On
Imports System.Text
Imports System.Threading
Imports System.Security.Cryptography
Imports System.IO

Public Class Channels
    Dim objWLWDatabase As WLWDatabase             'Datatbase object
    Dim thrDownloadChannels As Thread             'Download data thread
    '--------------------------  Download and Parse SOLRITRA Data  --------------------------------------

    Private Function EncodeMarsKey(ByVal strInput As String) As String
        '
        '   Returns an MD5 hash of strInput
        '
        '
        Dim arrBytes As Byte()
        Dim objMD5 As MD5CryptoServiceProvider

        ' ASCII encoding turns any non-ASCII character into '?' before hashing.
        arrBytes = ASCIIEncoding.ASCII.GetBytes(strInput)
        objMD5 = New MD5CryptoServiceProvider
        arrBytes = objMD5.ComputeHash(arrBytes)

        ' 16 hash bytes become 47 characters with dashes. Removing the dashes leaves 32 uppercase
        ' hex characters.
        EncodeMarsKey = BitConverter.ToString(arrBytes).Replace("-", "")

    End Function
    Private Sub GetChannelRecords()
        '
        '   Download updated SOLRITRA data then create the "SOLRITRA Channels.dat" flat file
        '
        'SOLRITRA Express stores the current channel list as a flat file with a row for each current channel.
        'Each row or record has the following format: Callsign|Grid Square|Frequency|Mode|Hours
        '
        Dim dstData As DataSet
        Dim sbData As StringBuilder
        Dim strConnectTime As String
        Dim strSQLStatement As String
        Dim strMCRAKey As String
        Dim strCurrentKey As String
        Dim rowData As DataRow
        Dim objComponent As Propagation

        'Check if channel records need updating

        If Globals.dttChannelsUpdated.Month <> DateTime.UtcNow.Month OrElse
           Globals.dttChannelsUpdated.Year <> DateTime.UtcNow.Year Then
            'Time to update the MARS channel file...
            'Make sure that a connection can be made to the database...

            Try
                ' This is a probe query whose result is discarded. It lets an unreachable database
                ' end the update before the status label changes.
                objWLWDatabase.FillDataSet("SELECT Location FROM CMSStatus LIMIT 1",
                                           "Records")
            Catch
                Globals.objMain.lblAdvice.Text = "Unable to access the SOLRITRA channels data..."
                Exit Sub
            End Try

            Globals.objMain.lblAdvice.Text = "STANDBY - Downloading updated SOLRITRA channels data..."
            ' Refresh now so the standby message paints before the blocking download, which runs
            ' on the calling thread.
            Globals.objMain.barStatus.Refresh()

            ' Stays empty if the service type matches no case below.
            strSQLStatement = ""
            ' A fixed-width, zero-padded format makes the text comparison in SQL order the same
            ' way as time. Only channels seen in the last 72 hours are selected.
            strConnectTime = DateTime.UtcNow.AddHours(-72).ToString("yyyy/MM/dd HH:mm",
                                                                     System.Globalization.CultureInfo.InvariantCulture)

            Select Case Globals.enmServiceType
                Case Is = Globals.ServiceType.Amateur, Globals.ServiceType.MaritimeMobile
                    'SQL statement to pull records from the SOLRITRA Channels table.

                    strSQLStatement = "SELECT Callsign, GridSquare, Frequency, Mode, Hours FROM SOLRITRAChannels" &
                                      " WHERE  Timestamp > '" & strConnectTime &
                                      "' AND Mode > 9 AND Frequency > 1800000 AND GroupReference < 2 " &
                                      "AND Callsign <> '' ORDER BY Callsign, Frequency"
                ' Includes the group references taken for Amateur and Maritime Mobile, plus group
                ' 2.
                Case Globals.ServiceType.EMCOMM
                    'SQL statement to pull records from the SOLRITRA Channels table.

                    strSQLStatement = "SELECT Callsign, GridSquare, Frequency, Mode, Hours FROM SOLRITRAChannels " &
                                      "WHERE Timestamp > '" & strConnectTime &
                                      "' AND Mode > 9 AND Frequency > 1800000 AND GroupReference < 3 " &
                                      "AND Callsign <> '' ORDER BY Callsign, Frequency"
                Case Globals.ServiceType.MARS
                    'Check for MARS/Federal agency access key
                    strCurrentKey = Globals.objINIFile.GetString("Properties", "MCRAKey", "none")

                    ' The saved key is the hash of the access string joined to the callsign, so
                    ' changing the callsign brings the prompt back. The default "none" can never
                    ' equal a 32-character hash, so the first run always prompts.
                    If strCurrentKey <> EncodeMarsKey(Globals.strMARSChannelsAccess & Globals.strMyCallsign) Then
                        'MARS/Federal channels not available, request key
                        strMCRAKey = InputBox("Enter access key for MARS/Federal channels data...",
                                              "MARS/Federal Access Key")
                        ' Option Compare Text makes this match ignore letter case. The hash saved
                        ' below is of the text exactly as typed.
                        If strMCRAKey = Globals.strMARSChannelsAccess Then
                            'Change key is correct and matches hardcoded key
                            Globals.objINIFile.WriteString("Properties", "MCRAKey", EncodeMarsKey(strMCRAKey & Globals.strMyCallsign))
                        Else
                            'Incorrect key, bail out
                            Globals.objMain.lblAdvice.Text = "MAR/Federal access key required..."
                            Exit Sub
                        End If
                    End If
                    ' Takes only group 3, unlike the other service types.
                    strSQLStatement = "SELECT Callsign, GridSquare, Frequency, Mode, Hours FROM SOLRITRAChannels" &
                                      " WHERE Timestamp > '" & strConnectTime &
                                      "' AND Mode > 9 AND Frequency > 1800000 AND GroupReference = 3 " &
                                      "AND Callsign <> '' ORDER BY Callsign, Frequency"
            End Select

            'Create dataset that contains selected records.

            Try
                dstData = objWLWDatabase.FillDataSet(strSQLStatement,
                                                     "Records")
            Catch
                Globals.objMain.lblAdvice.Text = "Unable to access the SOLRITRA channels data..."
                Exit Sub
            End Try

            'Write each selected record as a new line in to the SOLRITRA channel flat file.

            sbData = New StringBuilder
            For Each rowData In dstData.Tables(0).Rows
                sbData.Append(rowData("Callsign").ToString() & "|")
                sbData.Append(rowData("GridSquare").ToString() & "|")
                sbData.Append(rowData("Frequency").ToString() & "|")
                sbData.Append(rowData("Mode").ToString() & "|")
                sbData.Append(rowData("Hours").ToString().Replace(" ", "") & vbCrLf)
                ' Quitting here leaves the existing flat file untouched and skips the propagation
                ' refresh.
                If Globals.blnClosing Then
                    Globals.objMain.lblAdvice.Text = ""
                    Exit Sub
                End If
            Next
            ' False means the file is replaced, not appended. With zero rows it is written empty.
            My.Computer.FileSystem.WriteAllText(Globals.strDataDirectory & "SOLRITRA Channels.dat",
                sbData.ToString(), False)

            'Create Propagation object to refresh the propagation estimate.

            objComponent = New Propagation()
            ' Reached only after the file is written. Every early exit above skips it.
            objComponent.RefreshPathQuality()
        End If

    End Sub
    Public Sub New(Optional ByVal blnFullUpdate As Boolean = True)
        'Parameter specifies if a full update of channel data is needed.
        ' False indicates that just the path quality is updated.
        '
        If blnFullUpdate Then
            '  Update individual channel data
            objWLWDatabase = New WLWDatabase()
            ' objWLWDatabase must be created before this call.
            GetChannelRecords()
        Else
            ' Update path quality/propagation estimate only
            Dim objComponent As New Propagation()
            objComponent.RefreshPathQuality()
        End If
    End Sub
End Class
