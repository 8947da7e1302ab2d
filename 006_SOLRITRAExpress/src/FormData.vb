Option Compare Text
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports SOLRITRA_Express.Globals
Imports TortatraInterop

Public Class FormData

    ''' <summary>
    ''' Every KML element is written in this namespace with no prefix, so the writer declares it
    ''' once as the default namespace on the root kml element and the child elements inherit it.
    ''' </summary>
    Private Const strKMLNamespace As String = "http://www.opengis.net/kml/2.2"

    ''' <summary>
    ''' Cache of loaded form sets keyed by form name, filled by GetFormSet and emptied by
    ''' CloseAllFormSets; the default comparer makes keys case-sensitive, so two spellings of a name
    ''' that differ only in case get separate entries.
    ''' </summary>
    Private dicFormSet As New Dictionary(Of String, FormSet)
    ''' <summary>
    ''' Size limits enforced by CleanPositionUpdateMessage on server position listings; 16777216
    ''' bytes is 16 × 1024 × 1024, the 16 MiB quoted in its rejection text.
    ''' </summary>
    Private Const intMaximumPositionUpdateBytes As Integer = 16777216
    Private Const intMaximumPositionUpdateLines As Integer = 55000
    Private Const intMaximumPositionUpdateRecords As Integer = 50000
    ''' <summary>
    ''' Applies to preamble lines before the header and to every record line; longer preamble lines
    ''' reject the whole listing, while longer record lines only count as rejected records.
    ''' </summary>
    Private Const intMaximumPositionUpdateLineLength As Integer = 1024
    ''' <summary>
    ''' Every accepted record is at least this long, which keeps the fixed-column substrings read by
    ''' ValidatePositionUpdateRecord and ParseNearestNeighborLine inside the string; at exactly 67
    ''' characters the comment taken from index 67 onward is simply empty.
    ''' </summary>
    Private Const intMinimumPositionRecordLength As Integer = 67
    ''' <summary>
    ''' Minimum length a line must have before IsPositionRecordWithoutCoordinates will treat it as a
    ''' no-position entry to be ignored rather than a record to validate.
    ''' </summary>
    Private Const intMinimumNoPositionRecordLength As Integer = 73
    ''' <summary>
    ''' Lines before one starting with this exact text (ordinal, case-sensitive) are preamble; the
    ''' header line itself is never stored as a record.
    ''' </summary>
    Private Const strPositionUpdateHeader As String = "CALL     Dist(nm @ DegT)        POSITION             REPORTED            COMMENT"
    Private Const strPositionUpdateTruncatedNotice As String = "...Truncated listing due to size!"
    Private Const strNoLatLongNotice As String = "No Lat/Lon reported"
    ''' <summary>
    ''' Select value for a multi-value or number column meaning no filter; CheckFilterMatch returns
    ''' False for it and CheckFormDataSelected does not count it as a selection.
    ''' </summary>
    Public strNoMatch As String = "(Ignore)" 'needs to match value in SOLRITRA_Express_Form_Viewer module
    ''' <summary>
    ''' Used as a text column's select operator to invert the match; SetupFilterSelections maps the
    ''' stored code NOTSTAR to it, and CheckFilterMatch negates the contains test when it is set.
    ''' </summary>
    Public strNoMatchTextFilter As String = "^*"
    ''' <summary>
    ''' Column colour meaning a match does not change the pin colour; CheckFormDataSelected skips
    ''' such columns when choosing between a single colour and the multi-colour.
    ''' </summary>
    Public strNoSelectColor As String = "(default)"
    Public strMultiColor As String = "White"
    ''' <summary>
    ''' The form name and subject pairs for the server position services; ProcessNearestNeighbor
    ''' expects the reply subject to be "INQUIRY: " followed by the subject value.
    ''' </summary>
    Public strNearestNeighborForm As String = "Nearest Position Reports"
    Public strNearestNeighborSubject As String = "SELSALOR_NEARBY"
    Public str30DayPositionReportForm As String = "30 Day Position Reports"
    Public str30DayPositionReportSubject As String = "SELSALOR_MOBILES"
    ''' <summary>
    ''' Labels held in FormRecord's typed fields rather than in lstValues. MakeFormDataFileRecord
    ''' writes them itself, ProcessFormDataSection strips them from lstValues, and the CSV and KML
    ''' writers leave them out of the extra columns. Array Contains compares ordinally, so only
    ''' these exact spellings are excluded.
    ''' </summary>
    Public aryStandardFormColumns() As String = {"MapFileName", "MessageId", "DateTime", "Latitude", "Longitude", "Location source", "MGRS", "Sender", "Subject"}

    ''' <summary>
    ''' The directory and name are joined with no separator, so strFormDataDirectory has to end in a
    ''' path separator for the file to land inside it.
    ''' </summary>
    Public Function FormFileName(objFormSet As FormSet) As String

        Return strFormDataDirectory & objFormSet.strFormName & ".txt"

    End Function

#Region "Read Form Stuff"

    ''' <summary>
    ''' Always returns a FormSet. When the file is missing or cannot be read, the set comes back
    ''' with no records; when the file is missing, its filters are not loaded here either.
    ''' GetFormSet caches whatever this returns.
    ''' </summary>
    Public Function ReadFormData(strFormName As String) As FormSet

        Dim objFormSet As New FormSet
        objFormSet.strFormName = strFormName
        Dim strFileName As String = strFormDataDirectory & strFormName & ".txt"
        If Not File.Exists(strFileName) Then Return objFormSet
        objFormSet.OpenIniFile()

        Dim aryLines() As String
        Try
            ' The file is read before taking objFormDataLock, so disk I/O never holds up other
            ' threads that are waiting on the record list.
            aryLines = File.ReadAllLines(strFileName)
        Catch
            Exceptions("[ReadFormData] Exception: " & Err.Description, True)
            Return objFormSet
        End Try

        SyncLock objFormDataLock

            ' Existing records are cleared first, so a reload replaces the list instead of
            ' doubling it.
            objFormSet.ResetFormRecords()

            For Each strRec In aryLines

                ' Blank lines give Nothing and are skipped; a non-blank line with no parsable
                ' label=value pieces still produces a record with an empty value list.
                Dim lstValues = ParseFileRecord(strRec)

                ' ----- We put in a crude version check on the file record
                If lstValues IsNot Nothing Then

                    Dim objForm As New FormRecord
                    objForm.lstValues = lstValues

                    ' GetStandardParameters fills the typed fields from the labels.
                    ' AddSenderAndRange then adds Sender and Range entries that older files may
                    ' lack, computing Range from the station position at load time.
                    GetStandardParameters(objForm, lstValues)
                    AddSenderAndRange(objForm)

                    objFormSet.AddFormRecord(objForm)

                End If

            Next

            ' Both flags are raised so the map redraws and SetupColumns rebuilds the column list
            ' on its next call.
            objFormSet.blnNewRecords = True
            objFormSet.blnNeedColUpdate = True

        End SyncLock

        ' ----- Read in the filters
        objFormData.ReadFormFilters(objFormSet)

        Return objFormSet

    End Function
    ''' <summary>
    ''' Builds a throw-away set for showing one message on a map. It is never put in dicFormSet or
    ''' written to disk, and it holds zero or one record.
    ''' </summary>
    Public Function MakeFormSetForMessage(objMessage As Message) As FormSet

        ' ----- This function formats a single message to display on a map as a FormSet
        ' -----     with a single instance

        Dim objFormSet As New FormSet
        objFormSet.blnSingleMessage = True
        objFormSet.strFormName = "message " & objMessage.MessageId & " -- " & objMessage.Subject

        ' MakeMessageMapEntry returns Nothing when the message header has no valid location; the
        ' set is then returned with no records after the exception is logged.
        Dim objForm As FormRecord = objFormData.MakeMessageMapEntry(objMessage)
        If objForm Is Nothing Then

            Exceptions("[FormData.MakeFormSetForMessage] Unable to create a map entry for message " & objMessage.MessageId & ". Invalid X-Location: " & objMessage.Location, True)

        Else

            objFormSet.AddFormRecord(objForm)

        End If

        SetupColumns(objFormSet)
        Return objFormSet

    End Function
    ''' <summary>
    ''' Adds every parsable record to one form set, rewrites that set's file once, and regenerates
    ''' the auto outputs. The reply counts only records that AddFormRecord accepted as new.
    ''' </summary>
    Public Function MergeFormRecords(aryRecords() As String) As String

        ' ----- Inputs should be strings as found in FormData.txt files.
        ' ----- These will be added to the existing files.
        ' ----- We return a status string

        Dim strReply As String = ""

        Dim objFormSet As FormSet = Nothing
        Dim intAdds As Integer = 0

        SyncLock objFormDataLock

            For Each strRec In aryRecords

                Dim lstValues = ParseFileRecord(strRec)

                ' ----- We put in a crude version check on the file record
                If lstValues IsNot Nothing Then

                    Dim objForm As New FormRecord
                    objForm.lstValues = lstValues

                    GetStandardParameters(objForm, lstValues)

                    If objForm.strFormName <> "" And objForm.strMessageId <> "" Then

                        ' The target set is fixed by the first record that has both a form name
                        ' and a message ID; later records join that same set whatever their own
                        ' MapFileName says.
                        If objFormSet Is Nothing Then
                            objFormSet = GetFormSet(objForm.strFormName)
                            objFormSet.OpenIniFile()
                        End If

                        ' AddFormRecord returns False for a duplicate, so resending an exported
                        ' file adds nothing and leaves the count unchanged.
                        If objFormSet.AddFormRecord(objForm) Then
                            intAdds += 1
                            objFormSet.blnNewRecords = True
                            objFormSet.blnNeedColUpdate = True
                        End If

                    End If

                End If

            Next


            ' The file is rewritten whenever at least one record was valid, even if all were
            ' duplicates; outputs are regenerated only when that write succeeds.
            If objFormSet IsNot Nothing Then

                Dim strTemp As String = WriteFormData(objFormSet)
                If strTemp = "" Then
                    CheckAutoCSVGenerate(objFormSet)
                    CheckAutoKMLGenerate(objFormSet)
                End If

                strReply = intAdds.ToString & " new records were added to the " & objFormSet.strFormName & " form."

            Else
                strReply = "*No records were added.  The input file is empty or invalid."
            End If

        End SyncLock

        Return strReply

    End Function
    ''' <summary>
    ''' Select Case follows Option Compare Text, so "messageid" or "LATITUDE" also match. When a
    ''' label appears twice, the later entry overwrites the earlier field. A date that fails to
    ''' parse falls back to DateTime.MinValue.
    ''' </summary>
    Private Sub GetStandardParameters(objForm As FormRecord, lstValue As List(Of FormValue))

        ' ----- This routine sets the standard parameters based on recognized strValue field names.

        For Each objEntry In lstValue

            Select Case objEntry.strLabel

                Case "MapFileName"
                    objForm.strFormName = StripFolder(objEntry.strValue)
                Case "MessageId", "MessageID", "Message ID", "Message Id"
                    objForm.strMessageId = CleanMID(objEntry.strValue)
                Case "Subject"
                    objForm.strSubject = objEntry.strValue
                Case "DateTime", "Date Time", "Report Date/Time", "Date/Time", "1a. Date/Time"
                    objForm.dttDate = objSELSALORInterop.ParseGeneralDate(objEntry.strValue, DateTime.MinValue)
                Case "Latitude"
                    ' An empty coordinate leaves the field as it was, which is zero for a new
                    ' record, and zero means no position throughout this class.
                    If objEntry.strValue <> "" Then objForm.dblLatitude = ConvertStringToDouble(objEntry.strValue, "GetStandardParameters Latitude")
                Case "Longitude"
                    If objEntry.strValue <> "" Then objForm.dblLongitude = ConvertStringToDouble(objEntry.strValue, "GetStandardParameters Longitude")
                Case "Location source", "Location Source"
                    objForm.strLocSource = objEntry.strValue
                Case "MGRS"
                    objForm.strMGRS = objEntry.strValue
                Case "Sender"
                    objForm.strSender = CleanTrashCharacters(objEntry.strValue)
                Case "Address"
                    objForm.strAddress = CleanTrashCharacters(objEntry.strValue)

            End Select

        Next

        ' Out-of-range or non-finite coordinates are zeroed before the MGRS step, so no grid
        ' reference is computed from an impossible position.
        IgnoreInvalidFormCoordinates(objForm, objForm.strMessageId)

        ' ----- If an MGRS is not filled in, try to fill it in
        If objForm.strMGRS.Length < 13 Then
            If objForm.dblLatitude <> 0 And objForm.dblLongitude <> 0 Then objForm.strMGRS = objSELSALORInterop.LatitudeLongitudeToMGRS(objForm.dblLatitude, objForm.dblLongitude)
        End If

    End Sub
    ''' <summary>
    ''' Example: a latitude of 95.2 is logged and set to 0.0. From then on the record counts as
    ''' having no position, so maps skip it and MakeRangeValue gives no Range.
    ''' </summary>
    Private Sub IgnoreInvalidFormCoordinates(objForm As FormRecord, strMessageId As String)

        ' ----- Some form contributors can export an invalid/impossible geographic position.
        ' ----- Rather than letting that position abort the form import and form processing
        ' ----- chain, mark the value as absent so the rest of the form data can be saved.

        If Double.IsNaN(objForm.dblLatitude) OrElse Double.IsInfinity(objForm.dblLatitude) _
                OrElse objForm.dblLatitude < -90.0 OrElse objForm.dblLatitude > 90.0 Then

            EventsLog("*** Ignored invalid Latitude value in FormData.txt for message " _
                      & strMessageId & ": " & objForm.dblLatitude.ToString(), True)
            objForm.dblLatitude = 0.0
        End If

        If Double.IsNaN(objForm.dblLongitude) OrElse Double.IsInfinity(objForm.dblLongitude) _
                OrElse objForm.dblLongitude < -180.0 OrElse objForm.dblLongitude > 180.0 Then

            EventsLog("*** Ignored invalid Longitude value in FormData.txt for message " _
                      & strMessageId & ": " & objForm.dblLongitude.ToString(), True)
            objForm.dblLongitude = 0.0
        End If

    End Sub
    ''' <summary>
    ''' Labels are compared case-insensitively. Any label starting with "Range " counts, so a record
    ''' holding "Range (km)" is not given a second "Range (mi)" after the distance unit changes.
    ''' </summary>
    Private Sub AddSenderAndRange(objForm As FormRecord)

        ' ----- This routine makes sure we have a Sender field and a Range field in our record

        Dim blnHaveSender As Boolean = False
        Dim blnHaveRange As Boolean = False

        For Each objEntry In objForm.lstValues

            If objEntry.strLabel = "Sender" Then
                blnHaveSender = True
            End If

            If objEntry.strLabel.StartsWith("Range ") Then
                blnHaveRange = True
            End If

        Next

        If Not blnHaveSender Then

            Dim objNew As New FormValue
            objNew.strLabel = "Sender"
            objNew.enmType = FormValueType.MultiValue
            objNew.strValue = objForm.strSender
            objForm.lstValues.Add(objNew)

        End If

        If Not blnHaveRange Then

            ' MakeRangeValue returns Nothing when either coordinate is zero, so a record without a
            ' position never gets a Range entry.
            Dim objRange As FormValue = MakeRangeValue(objForm)
            If objRange IsNot Nothing Then objForm.lstValues.Add(objRange)

        End If

    End Sub
    ''' <summary>
    ''' Turns strAddress into coordinates through the interop address lookup. It is tried only when
    ''' an internet connection is reported, and only a non-Nothing result with blnValid set is
    ''' accepted; the source is marked AddressLookup.
    ''' </summary>
    Private Function GetLocationFromAddress(objForm As FormRecord) As LatitudeLongitude

        ' ----- We will try to turn the current address into coordinates.
        ' ----- Anything found will be returned inside a LatitudeLongitude class.
        ' ----- If this routine fails, we will return Nothing.

        If objForm.strAddress <> "" Then

            ' ----- We will try this (outside call) only if there is no HF connection.
            If objSELSALORInterop.HaveInternetConnection("FormData.GetLocationFromAddress", False) Then

                ' ----- There is presumably an internet connection here.
                ' ----- Let's try this.
                Dim objLatLong As TortatraInterop.Enumerations.LatitudeLongitude
                ' The interop result type differs from this class's LatitudeLongitude, so its
                ' fields are copied into a new object instead of being returned directly.
                objLatLong = objSELSALORInterop.AddressToCoordinates(objForm.strAddress)

                If objLatLong IsNot Nothing Then
                    If objLatLong.blnValid Then
                        ' ----- Success!
                        Dim objOutput As New LatitudeLongitude(True)

                        objOutput.dblLatitude = objLatLong.dblLatitude
                        objOutput.dblLongitude = objLatLong.dblLongitude
                        objOutput.enmLocSource = LocationSource.AddressLookup
                        objOutput.blnValid = True

                        Return objOutput
                    End If
                End If

            Else

                ' ----- Not running this search.
            End If

        End If

        ' ----- If we get to here, then we failed.
        Return Nothing

    End Function
    ''' <summary>
    ''' Rewrites the whole file from lstRecords with one AppendLine per record. The file therefore
    ''' always ends in a line break, and a later ReadFormData rebuilds exactly the records in
    ''' memory.
    ''' </summary>
    Public Function WriteFormData(objFormSet As FormSet) As String

        ' ----- This routine takes the current objFormSet.lstRecords data and writes it back
        ' -----  to the storage file.  If this is successful, we return an empty string.
        ' -----  Otherwise, we return an error information string.

        Dim sb As New StringBuilder
        For Each objForm In objFormSet.lstRecords
            sb.AppendLine(MakeFormDataFileRecord(objForm))
        Next

        Dim strFileName As String = FormFileName(objFormSet)
        Try
            ' WriteAllText replaces any existing content; on failure the error text is returned
            ' and the file may be left as it was.
            File.WriteAllText(strFileName, sb.ToString)
        Catch
            Return "Error creating form data file " & strFileName & " -- " & Err.Description
        End Try

        Return ""

    End Function

#End Region
#Region "Filter Set stuff - for final viewing"

    ' ----- Methods

    Public Function IsFilterName(strFilterName As String) As Boolean
        ' Nothing, the empty string and "(none)" mean no filter is chosen; under Option Compare
        ' Text "(NONE)" is rejected as well.
        If strFilterName Is Nothing OrElse strFilterName = "" Or strFilterName = "(none)" Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Takes a snapshot of the set's current display options and every column's operator, value and
    ''' colour under the given name, then saves all filters. It returns "" on success or when no
    ''' name is given.
    ''' </summary>
    Public Function StoreFilterSet(objFormSet As FormSet, strFilterName As String) As String

        ' ----- This routine takes a FormSet filter selections and stores them
        ' -----   as a FilterSet record

        If Not IsFilterName(strFilterName) Then Return ""

        ' ----- We need to add a record to the filter records
        Dim objNew As New FilterSet
        objNew.strFilterName = strFilterName
        objNew.strDefaultColor = objFormSet.strDefaultColor
        objNew.strMultiColor = objFormSet.strMultiColor
        objNew.strHomeColor = objFormSet.strHomeColor
        objNew.blnShowAllPoints = objFormSet.blnShowAllPoints
        objNew.blnFilterTextFields = objFormSet.blnFilterTextFields
        objNew.blnMustMatchAll = objFormSet.blnMustMatchAll
        objNew.enmDateLimit = objFormSet.enmDateLimit
        objNew.intDisplayHours = objFormSet.intDisplayHours
        objNew.blnLimitStartDateMap = objFormSet.blnLimitStartDateMap
        objNew.blnLimitEndDateMap = objFormSet.blnLimitEndDateMap
        objNew.dttStartDateMap = objFormSet.dttStartDateMap
        objNew.dttEndDateMap = objFormSet.dttEndDateMap

        ' Every column is stored, including unfiltered ones, so SetFormFilter restores the
        ' complete column state for the columns that still exist.
        For Each objCol In objFormSet.dicColumns

            Dim objrecCol As FormColumn = objCol.Value

            Dim objFilter As New FilterItem
            objFilter.strColumnName = objrecCol.strName
            objFilter.strSelectOperator = objrecCol.strSelectOperator
            objFilter.strSelectValue = objrecCol.strSelectValue
            objFilter.strColor = objrecCol.strColor

            objNew.lstFilterItems.Add(objFilter)

        Next

        ' ----- Add objNew in after functions deleted - up at end
        If objFormSet.lstFilterSet IsNot Nothing AndAlso objFormSet.lstFilterSet.Count > 0 Then

            ' ----- Toss any duplicates.
            Dim lstNew As New List(Of FilterSet)
            Dim blnFound As Boolean = False

            ' A filter with the same name, ignoring case, is replaced in place and the list order
            ' is kept; a new name is appended. Example: saving "Storm" over an existing "STORM"
            ' keeps it at the same position.
            For Each objExist In objFormSet.lstFilterSet
                If objExist.strFilterName.ToUpper = objNew.strFilterName.ToUpper Then
                    lstNew.Add(objNew)
                    blnFound = True
                Else
                    lstNew.Add(objExist)
                End If
            Next

            If Not blnFound Then lstNew.Add(objNew)

            objFormSet.lstFilterSet = lstNew

        Else

            ' ----- We have no FilterSets yet
            objFormSet.lstFilterSet = New List(Of FilterSet)
            objFormSet.lstFilterSet.Add(objNew)

        End If

        ' The whole list is rewritten, so the JSON file always mirrors lstFilterSet.
        Return WriteFilterFile(objFormSet)

    End Function
    ''' <summary>
    ''' Stores filters next to the form's data file as one serialized FilterSet per line, the layout
    ''' that ReadFormFilters reads back line by line.
    ''' </summary>
    Private Function WriteFilterFile(objFormSet As FormSet) As String

        ' ----- Write the filter information out to disk

        Dim strFileName As String = strFormDataDirectory & objFormSet.strFormName _
                            & "_Filters.json"

        If objFormSet.lstFilterSet.Count = 0 Then
            ' ----- Clean up
            Try
                File.Delete(strFileName)
            Catch
                Return ""
            End Try

        End If

        Dim sb As New StringBuilder
        For Each objFilter In objFormSet.lstFilterSet
            Dim strRec As String = JsonSerializer(Of FilterSet).Serialize(objFilter)
            sb.AppendLine(strRec)
        Next

        Try
            File.WriteAllText(strFileName, sb.ToString)
        Catch
            Return "Error writing filters to " & strFileName & " -- " & Err.Description
        End Try

        Return ""

    End Function
    ''' <summary>
    ''' Always starts from an empty list, so a missing or unreadable file leaves the form with no
    ''' filters. Each line is deserialized on its own, so a corrupt line drops only that one filter.
    ''' </summary>
    Public Sub ReadFormFilters(objFormSet As FormSet)

        objFormSet.lstFilterSet = New List(Of FilterSet)

        Dim strFileName As String = strFormDataDirectory & objFormSet.strFormName _
                            & "_Filters.json"

        Dim aryLines() As String
        Try
            aryLines = File.ReadAllLines(strFileName)
        Catch
            Return
        End Try

        For Each strRec In aryLines
            Try
                Dim objNew = JsonSerializer(Of FilterSet).DeSerialize(strRec)
                objFormSet.lstFilterSet.Add(objNew)
            Catch
                Dim strError As String = Err.Description
            End Try
        Next

    End Sub
    ''' <summary>
    ''' Under Option Compare Text the name test ignores case. The current filter name is cleared if
    ''' it was removed, so SetupFilterSelections will not try to reapply it.
    ''' </summary>
    Public Sub RemoveFilterSet(objFormSet As FormSet, strFilterName As String)

        Dim lstNew As New List(Of FilterSet)

        For Each objRec In objFormSet.lstFilterSet
            If objRec.strFilterName <> strFilterName Then
                lstNew.Add(objRec)
            End If
        Next

        objFormSet.lstFilterSet = lstNew

        If objFormSet.strCurrentFilter = strFilterName Then objFormSet.strCurrentFilter = ""

        WriteFilterFile(objFormSet)

    End Sub

#End Region
#Region "Write/delete Form stuff"

    ''' <summary>
    ''' Empties the set's records and drops dicColumns so that SetupColumns rebuilds them. It then
    ''' writes an empty data file and lets the auto CSV and KML outputs regenerate as empty as well.
    ''' </summary>
    Public Function DeleteFormData(objFormSet As FormSet) As String

        Dim strResult As String = Nothing

        SyncLock objFormDataLock

            objFormSet.ResetFormRecords()

            objFormSet.dicColumns = Nothing

            Dim strReply As String = WriteFormData(objFormSet)
            strResult = strReply
            If strReply = "" Then
                CheckAutoCSVGenerate(objFormSet)
                CheckAutoKMLGenerate(objFormSet)
            End If

            objFormSet.blnNewRecords = True
            objFormSet.blnNeedColUpdate = True

        End SyncLock

        Return strResult

    End Function

    ''' <summary>
    ''' Appends one record to the form's file without loading the set. The CRLF placed before the
    ''' record separates it from a file that has no trailing line break; after a WriteFormData file
    ''' this leaves a blank line, which ParseFileRecord skips.
    ''' </summary>
    Private Sub AddNewFormRecord(objForm As FormRecord)

        Dim strOutput As String = MakeFormDataFileRecord(objForm)
        Dim strFormDataFile As String = strFormDataDirectory & objForm.strFormName & ".txt"

        SyncLock objFormDataLock

            If File.Exists(strFormDataFile) Then

                ' ----- Let's try to add this to the file.
                Try
                    File.AppendAllText(strFormDataFile, vbCrLf & strOutput)
                    Return
                Catch
                    FormDataDebug("Error creating form data file " & strFormDataFile & " -- " & Err.Description)
                    EventsLog("*** Error creating form data file " & strFormDataFile & " -- " & Err.Description, True)
                    Return
                End Try

            End If


            ' ----- We need to create a new file.
            Try
                File.WriteAllText(strFormDataFile, strOutput)
            Catch
                FormDataDebug("Error creating form data file " & strFormDataFile & " -- " & Err.Description)
                EventsLog("*** Error creating form data file " & strFormDataFile & " -- " & Err.Description, True)
                Return
            End Try

        End SyncLock

    End Sub
    ''' <summary>
    ''' Serialises a record as "Label:Type=Value" pieces joined by "|", standard fields first, for
    ''' example "MapFileName:T=Daily Plan|MessageId:T=...". A non-empty strExportFormName replaces
    ''' the MapFileName so exported lines merge into that form.
    ''' </summary>
    Private Function MakeFormDataFileRecord(objForm As FormRecord, Optional strExportFormName As String = "") As String

        Dim sb As New StringBuilder

        Dim strMapFileName As String = objForm.strFormName
        If strExportFormName <> "" Then strMapFileName = strExportFormName
        sb.Append("MapFileName:T=" & strMapFileName)

        sb.Append("|MessageId:T=" & objForm.strMessageId)
        sb.Append("|Subject:T=" & objForm.strSubject)
        sb.Append("|DateTime:T=" & FormatNetworkDate(objForm.dttDate))
        sb.Append("|Sender:M=" & objForm.strSender)

        sb.Append("|Latitude:T=" & objForm.dblLatitude.ToString)
        sb.Append("|Longitude:T=" & objForm.dblLongitude.ToString)
        sb.Append("|MGRS:T=" & objForm.strMGRS)

        ' ----- If we already have a a slightly different location source entry, use it, not the one created by FormData.
        If objForm.strLocSource <> "" Then
            ' The typed location source is written with a fixed choice list only when lstValues
            ' has no location-source field of its own, so the record never carries two such
            ' entries.
            If Not HaveLocationSource(objForm) Then sb.Append("|Location source:M:Form entry,GPS,User specified,Grid square,Address lookup=" & objForm.strLocSource)
        End If

        ' ----- We dump out all the other stuff.
        For Each objEntry In objForm.lstValues

            ' Standard labels are already written above. This test is case-sensitive, so a
            ' differently cased standard label would be written a second time as an extra field.
            If Not aryStandardFormColumns.Contains(objEntry.strLabel) Then

                sb.Append("|" & objEntry.strLabel)

                ' Multi-value entries with choices become ":M:a,b=", those without choices ":M=",
                ' numbers ":N=", and everything else ":T=". ParseFormValue reads these same forms
                ' back.
                If objEntry.enmType = FormValueType.MultiValue Then
                    If objEntry.lstChoices.Count > 0 Then
                        sb.Append(":M:")
                        Dim blnFirst As Boolean = True
                        For Each strChoice In objEntry.lstChoices
                            If Not blnFirst Then sb.Append(",")
                            blnFirst = False
                            sb.Append(strChoice.Trim)
                        Next
                        sb.Append("=")
                    Else
                        sb.Append(":M=")
                    End If
                ElseIf objEntry.enmType = FormValueType.Number Then
                    sb.Append(":N=")
                Else
                    sb.Append(":T=")
                End If

                ' ----- Just in case we find a rogue pipe symbol earlier.
                sb.Append(objEntry.strValue.Replace("|"c, " "c))

            End If

        Next

        Return sb.ToString

    End Function
    ''' <summary>
    ''' Matches the three location-source spellings after lower-casing, so any letter case counts.
    ''' </summary>
    Private Function HaveLocationSource(objForm As FormRecord) As Boolean

        For Each objEntry In objForm.lstValues

            Select Case objEntry.strLabel.ToLower

                Case "location source", "source of coordinates", "location_source"
                    Return True

            End Select

        Next

        Return False

    End Function

#End Region
#Region "Read/Write/Analyze Columns & Filter - for processing new form records"

    ''' <summary>
    ''' Returns the cached set unless blnForceDataRead is set, in which case the flag is cleared and
    ''' the set is reloaded. The disk read runs outside the lock, and the second locked step
    ''' replaces any entry another thread stored meanwhile, so the last reader wins.
    ''' </summary>
    Public Function GetFormSet(strFormName As String) As FormSet

        ' ----- If this file set is loaded, get it and return it.
        ' ----- Otherwise, load it from the disk and return it.

        SyncLock objFormDataLock

            If dicFormSet.ContainsKey(strFormName) Then
                Dim objOutput As FormSet = dicFormSet(strFormName)
                If Not objOutput.blnForceDataRead Then
                    Return objOutput
                Else
                    objOutput.blnForceDataRead = False
                End If
            End If

        End SyncLock

        ' ----- We need to read the data.
        Dim objNew As FormSet = ReadFormData(strFormName)

        SyncLock objFormDataLock

            ' ----- Make sure there was not a thread race condition and we don't already have this loaded.
            If dicFormSet.ContainsKey(strFormName) Then
                dicFormSet(strFormName) = objNew
            Else
                dicFormSet.Add(strFormName, objNew)
            End If

        End SyncLock

        ' OpenIniFile runs on every fresh load, including sets returned by ReadFormData for forms
        ' that have no data file yet.
        objNew.OpenIniFile()

        Return objNew

    End Function
    ''' <summary>
    ''' Closes every cached set and starts a new empty dictionary, so the next GetFormSet reads from
    ''' disk again.
    ''' </summary>
    Public Sub CloseAllFormSets()

        ' ----- This routine closes any remaining files from the dicFormsSet list.

        For Each objItem In dicFormSet
            objItem.Value.Close()
        Next
        dicFormSet = New Dictionary(Of String, FormSet)

    End Sub
    ''' <summary>
    ''' Example: "MapFileName:T=Plan|Notes=hi|junk" gives two FormValues, because the piece without
    ''' "=" is dropped. A blank line gives Nothing, which tells callers to skip it.
    ''' </summary>
    Private Function ParseFileRecord(strRec As String) As List(Of FormValue)

        ' ----- Split a FormData.txt rec into components.  We will consider anything in the 
        ' ----- format "label:formvaluetype=value" to be a form record entry.
        ' ----- Note that the "type" can have a multivalue with form label of ":M:choice1,choice2" before the "=".
        ' ----- Return a list of FormValue entries.

        If strRec.Trim = "" Then Return Nothing

        Dim lstReply As New List(Of FormValue)

        For Each entry In strRec.Split("|"c)

            Dim objEntry As FormValue = ParseFormValue(entry)
            If objEntry IsNot Nothing Then lstReply.Add(objEntry)

        Next

        Return lstReply

    End Function

#End Region
#Region "Form Data Processing"

    ''' <summary>
    ''' Returns True only when the form record itself was new and saved. The companion Messages
    ''' record is always offered to AddIncomingFormDataRecord and its result is ignored.
    ''' </summary>
    Public Function ParseFormDataFile(objMessage As Message, strData As String,
                                      Optional objBudget As AutomaticFormDataProcessingBudget = Nothing) As Boolean

        ' ----- This routine handles received content in the FormData.txt message.
        ' ----- First we read in the file data into our objForm structure.
        ' ----- Then we will pull up the corresponding form set.
        ' ----- Finally, we will record the new form data.
        ' ----- The FormData.txt file should properly end in a CRLF.CRLF.

        ' ----- We returning True if we have added a new entry to the form.

        Dim strMessageId As String = objMessage.MessageId
        FormDataDebug("---  Checking FormData.txt file for message " & strMessageId & " for form data  ---")

        ' ----- Make sure we have something.
        Dim objForm As FormRecord = ProcessFormDataSection(objMessage, strData, objBudget)
        ' Nothing means a processing budget was exceeded or the data had no MapFileName; in either
        ' case no record is stored in any form.
        If objForm Is Nothing Then Return False

        ' ----- The ProcessFormDataSection routine will call sub-routine GetStandardParameters,
        ' -----   which pulls info from the Header Labels. It then sets them in the objForm.
        ' ----- Finally, we assign the names and save them.

        ' ----- Record the entry
        Dim blnChanged As Boolean = AddIncomingFormDataRecord(objForm)

        ' ----- Set up for a fake additional entry for the Messages form.  This step is the
        ' -----   first prerequisite for adding the Messages form record.
        Dim objAdd As New FormRecord
        ' The Messages copy shares the message ID, so a message processed twice is rejected as a
        ' duplicate in the Messages form as well.
        objAdd.dblLatitude = objForm.dblLatitude
        objAdd.dblLongitude = objForm.dblLongitude
        objAdd.strLocSource = objForm.strLocSource
        objAdd.strFormName = "Messages"
        objAdd.strMessageId = objForm.strMessageId
        objAdd.strFirstMessageId = objForm.strFirstMessageId
        objAdd.strSender = objForm.strSender
        objAdd.strSubject = objForm.strSubject
        objAdd.dttDate = objForm.dttDate
        objAdd.strMGRS = objForm.strMGRS

        ' ----- Like with the base form object, we know that the sender exists and we have
        ' ----- a range value. We will add the sender field and range to the new object.
        AddSenderAndRange(objAdd)

        ' ----- Add an entry to point back to the form reported for the message.
        If objMessage.Location = "" Then objMessage.Location = FormatLocation(objForm.dblLatitude, objForm.dblLongitude)
        ' The Associated Form value lets the Messages map entry point back to the real form. Just
        ' before this, the message's Location is filled from the form coordinates when it is
        ' empty, which changes the message object itself.
        Dim objExtra As New FormValue
        objExtra.strLabel = "Associated Form"
        objExtra.enmType = FormValueType.MultiValue
        objExtra.strValue = objForm.strFormName
        objAdd.lstValues.Add(objExtra)

        AddIncomingFormDataRecord(objAdd)

        Return blnChanged

    End Function
    ''' <summary>
    ''' Example: 12.5, -45.25 gives "12.500000N, 45.250000W"; the sign is removed and becomes the
    ''' hemisphere letter, and both values get six decimals.
    ''' </summary>
    Private Function FormatLocation(dblLatitude As Double, dblLongitude As Double) As String

        ' ----- This is a relaxed formatter to put a location into 6-digit format.
        ' ----- It is not a perfect formatter.

        ' ----- Get the direction
        Dim strDirection As String = "N"
        If dblLatitude < 0 Then
            dblLatitude = -dblLatitude
            strDirection = "S"
        End If
        Dim strEastWest As String = "E"
        If dblLongitude < 0 Then
            strEastWest = "W"
            dblLongitude = -dblLongitude
        End If

        Return ConvertDoubleToString(dblLatitude, "0.000000") & strDirection _
            & ", " & ConvertDoubleToString(dblLongitude, "0.000000") & strEastWest

    End Function
    ''' <summary>
    ''' Builds a Messages record from the header location, or returns Nothing when the header has
    ''' none. The MGRS is computed here, and a form name found in an attachment is added as
    ''' Associated Form.
    ''' </summary>
    Public Function MakeMessageMapEntry(objMessage As Message) As FormRecord

        ' ----- This function processes the Message record for location info to add to the message maps
        Dim objParams As LatitudeLongitude = ParseHeaderLocation(objMessage, True)

        ' ----- If we failed to find a location, return nothing
        If (objParams Is Nothing) OrElse Not objParams.blnValid Then Return Nothing

        ' ----- Otherwise, start setting up our Message record entry
        Dim objForm As New FormRecord
        objForm.dblLatitude = objParams.dblLatitude
        objForm.dblLongitude = objParams.dblLongitude
        objForm.strLocSource = LocSourceToString(objParams.enmLocSource)

        objForm.strFormName = "Messages"
        objForm.strMessageId = objMessage.MessageId
        objForm.strFirstMessageId = ""
        objForm.strSender = objMessage.Sender
        objForm.strSubject = objMessage.Subject
        objForm.dttDate = objMessage.MessageDate
        objForm.strMGRS = objSELSALORInterop.LatitudeLongitudeToMGRS(objForm.dblLatitude, objForm.dblLongitude)

        ' ----- We definitely have a sender field and range
        AddSenderAndRange(objForm)

        ' ----- Look for any attached forms to display
        Dim strAssociatedForm As String = FindAssociatedForm(objMessage)
        If strAssociatedForm <> "" Then

            Dim objInfo As New FormValue
            objInfo.strLabel = "Associated Form"
            objInfo.enmType = FormValueType.MultiValue
            objInfo.strValue = strAssociatedForm
            objForm.lstValues.Add(objInfo)

        End If

        Return objForm

    End Function
    ''' <summary>
    ''' Example: "SOLRITRA_Express_Form_Daily_Plan_initial_viewer.xml" ends its name at index 27, so the
    ''' 10 characters from index 17 give "Daily_Plan", returned as "Daily Plan". The first
    ''' attachment that yields a name wins.
    ''' </summary>
    Private Function FindAssociatedForm(objMessage As Message) As String

        ' ----- Go through the named attachments, like say SOLRITRA_Express_Form_MapFileName_initial_viewer.xml,
        ' ----- and pull out the MapFileName value, if possible

        For Each objAttach In objMessage.Attachments

            Dim strCheck As String = objAttach.FileName.Trim.ToLower

            If strCheck.StartsWith("solritra_express_form_") Then

                ' ----- We look for the ending we are most likely to find.
                Dim intFinish As Integer = strCheck.IndexOf("_initial_viewer.xml")
                ' The endings are tried from most to least specific; IndexOf returns -1 when an
                ' ending is missing, so the next one is tried.
                If intFinish <= 0 Then intFinish = strCheck.IndexOf("_viewer.xml")
                If intFinish <= 0 Then intFinish = strCheck.IndexOf("viewer.xml")
                If intFinish <= 0 Then intFinish = strCheck.IndexOf(".xml")

                ' ----- This should be a good MapFileName
                If intFinish > 17 Then
                    ' 17 is the length of "solritra_express_form_". Requiring intFinish to be greater
                    ' than 17 ensures at least one character of name lies between the prefix and
                    ' the ending.
                    Dim intFoundLength As Integer = intFinish - 17
                    Dim strFound As String = objAttach.FileName.Substring(17, intFoundLength)
                    strFound = strFound.Replace("_"c, " "c)
                    Return strFound.Trim
                End If

            End If

        Next

        ' ----- Found nothing to keep
        Return ""

    End Function
    ''' <summary>
    ''' Returns the first Associated Form value, or "" when there is none; the label test ignores
    ''' case under Option Compare Text.
    ''' </summary>
    Public Function GetAssociatedForm(objForm As FormRecord) As String

        For Each objValue In objForm.lstValues
            If objValue.strLabel = "Associated Form" Then Return objValue.strValue
        Next

        Return ""

    End Function

    ''' <summary>
    ''' GetFormSet runs before the lock because it may read from disk. True is returned only when
    ''' the record was new and the file rewrite succeeded; a failed write leaves the record in
    ''' memory but unsaved.
    ''' </summary>
    Public Function AddIncomingFormDataRecord(objForm As FormRecord) As Boolean

        ' ----- This routine takes a FormData.txt record that has been translated into
        ' -----   its component parts as a FormRecord object and saves it.
        ' ----- We return True if our save ended with new information; we return False
        ' -----     if the record was ignored for being short or a duplicate.

        Dim blnNewEntry As Boolean = True
        Dim objFormSet As FormSet = GetFormSet(objForm.strFormName)

        SyncLock objFormDataLock

            ' ----- See if this entry already exists.  If it is not a duplicate, we will add it.
            If objFormSet.AddFormRecord(objForm) Then

                objFormSet.blnNewRecords = True
                objFormSet.blnNeedColUpdate = True

                EventsLog("*** Added new data from message " & objForm.strMessageId & " to data for form " & objFormSet.strFormName, True)
                FormDataDebug("Added new data from message " & objForm.strMessageId & " to data for form " & objFormSet.strFormName)

                ' Each new record rewrites the whole file and reschedules the CSV and KML outputs;
                ' the background threads merge bursts of records into one output write.
                Dim strStatus As String = WriteFormData(objFormSet)
                If strStatus = "" Then

                    CheckAutoCSVGenerate(objFormSet)
                    CheckAutoKMLGenerate(objFormSet)

                    Return True

                Else

                    Exceptions("[FormData.AddIncomingFormDataRecord] Message " & objForm.strMessageId & ": " & strStatus, True)

                    Return False

                End If

            Else
                ' ----- A dupicate. Just leave it
                FormDataDebug("Ignore dupicate from message " & objForm.strMessageId & " for form " & objFormSet.strFormName)
                Return False
            End If

        End SyncLock

    End Function

#End Region
#Region "Nearest Position Processing"

    ''' <summary>
    ''' Accepts only a SERVICE/SYSTEM message whose subject matches exactly, cleans and validates
    ''' its listing, and rejects a message already stored. It then replaces every previous record of
    ''' the form with one record per position line.
    ''' </summary>
    Public Function ProcessNearestNeighbor(strFormName As String, strFormSubject As String, objMessage As Message) As Boolean

        ' ----- This routine handles incoming reply information expected from the 
        ' ----- Tortatra server for the Nearest Neighbor message request for something like
        ' ----- "Nearest Position Reports". Other requests with this format would include
        ' ----- "30 Day Position Reports".

        ' ----- The idea is to remove the previous report information for this form,
        ' ----- and replace it with the new information. 

        ' ----- We want a message with the right from address and the right subject.
        If Not objMessage.Sender.Equals("SERVICE", StringComparison.OrdinalIgnoreCase) _
                OrElse Not objMessage.Source.Equals("SYSTEM", StringComparison.OrdinalIgnoreCase) _
                OrElse Not objMessage.Subject.Equals("INQUIRY: " & strFormSubject, StringComparison.Ordinal) _
            Then
            ' ----- This is not the message for this.
            Return False
        End If

        ' ----- Get the records pulled from the message body.
        Dim lstCleanedRecords As List(Of String) = Nothing
        Dim intAcceptedRecords As Integer
        Dim intRejectedRecords As Integer
        Dim intIgnoredRecords As Integer
        ' Any non-empty status rejects the whole update and keeps the old records, so a damaged
        ' listing never erases the last good one.
        Dim strStatus As String = CleanPositionUpdateMessage(objMessage.Body, lstCleanedRecords, intAcceptedRecords, intRejectedRecords, intIgnoredRecords)
        If strStatus <> "" Then
            Exceptions("[FormData.ProcessNearestNeighbor] Rejected " & strFormSubject & " update: " & strStatus, True)
            EventsLog("*** Rejected " & strFormSubject & " update: " & strStatus, True)
            Return False
        End If

        ' ----- Get the form set
        Dim objFormSet As FormSet = GetFormSet(strFormName)

        ' ----- Check for a dupicate
        For Each objRec In objFormSet.lstRecords
            ' Stored IDs have the form "<message id>-001", so the text before the first dash is
            ' compared with the incoming ID to detect a resent message.
            Dim strBaseId As String = objRec.strMessageId
            Dim intLoc As Integer = strBaseId.IndexOf("-"c)
            If intLoc > 0 Then strBaseId = strBaseId.Substring(0, intLoc)
            If objMessage.MessageId = strBaseId Then

                ' ----- Ignore this resend.
                Return False

            End If
        Next

        ' ----- Build our records
        Dim strBaseMessageId As String = objMessage.MessageId
        ' Records are numbered from one with three digits: the first line of message "ABC" becomes
        ' "ABC-001", and numbers beyond 999 simply grow to four digits.
        Dim intBaseCounter As Integer = 1
        Dim lstFormRecords As New List(Of FormRecord)

        For Each strLine In lstCleanedRecords

            Dim objForm As FormRecord = ParseNearestNeighborLine(strFormName, strFormSubject,
                                        strBaseMessageId & "-" & intBaseCounter.ToString("000"),
                                        strLine)

            lstFormRecords.Add(objForm)
            intBaseCounter += 1

        Next


        SyncLock objFormDataLock

            ' ----- Remove all the prior records
            objFormSet.ResetFormRecords()

            ' ----- Assign the new records
            objFormSet.lstRecords.AddRange(lstFormRecords)
            ' The new list replaces the old one completely, and the raised blnNewRecords tells the map
            ' to redraw.
            objFormSet.blnNewRecords = True
            objFormSet.blnNeedColUpdate = True
            Dim strResult As String = WriteFormData(objFormSet)
            If strResult = "" Then
                CheckAutoCSVGenerate(objFormSet)
                CheckAutoKMLGenerate(objFormSet)
            End If

        End SyncLock

        ' Reaching this point means rejections stayed at or below 10% of records, so any rejected
        ' lines are only logged.
        If intRejectedRecords > 0 Then
            EventsLog("Removed " & intRejectedRecords.ToString & " unusable " & strFormSubject _
                & " records; retained " & intAcceptedRecords.ToString & ".", True)
        End If

        Return True

    End Function
    ''' <summary>
    ''' Scans the body line by line. Lines up to the header are preamble, blank lines, truncation
    ''' notices and no-position lines are ignored, and the rest are validated. Every limit failure
    ''' clears lstCleanedRecords so a caller never sees a partial list; "" means success.
    ''' </summary>
    Public Function CleanPositionUpdateMessage(strBody As String,
                                               ByRef lstCleanedRecords As List(Of String),
                                               ByRef intAcceptedRecords As Integer,
                                               ByRef intRejectedRecords As Integer,
                                               ByRef intIgnoredRecords As Integer) As String

        ' ----- This routine pulls the position records out of a nearest-neighbor or
        ' ----- 30-day position report message body and enforces the file limits used
        ' ----- for saved form-data files. The records are returned as storable lines.
        ' ----- A non-empty return value is a user-safe rejection reason.


        ' ----- Make sure we start clean
        lstCleanedRecords = New List(Of String)
        intAcceptedRecords = 0
        intRejectedRecords = 0
        intIgnoredRecords = 0

        ' ----- Make sure we have something
        If String.IsNullOrEmpty(strBody) Then Return "The message body is empty."

        ' ----- Make sure no one is trying to DOS my tiny system
        If System.Text.Encoding.UTF8.GetByteCount(strBody) > intMaximumPositionUpdateBytes Then
            ' The byte count is measured as UTF-8, so non-ASCII text uses up the 16 MiB limit
            ' faster than its character count suggests.
            Return "The position update is larger than 16 MiB."
        End If

        ' ----- Mark the lines that are in range, but not the lines that are too long
        Dim blnHaveHeader As Boolean = False
        Dim intLineCounter As Integer = 0
        Dim intRecordCounter As Integer = 0
        Dim strFirstRecordingError As String = ""

        ' StringReader.ReadLine accepts CR, LF or CRLF endings and strips them, so the length
        ' checks never count line terminators.
        Using objReader As New StringReader(strBody)
            Do

                Dim strLine As String = objReader.ReadLine()
                If strLine Is Nothing Then Exit Do

                ' ----- See if we have a DOS problem.
                intLineCounter += 1
                ' Every line counts toward this limit, including preamble, blank and ignored
                ' lines.
                If intLineCounter > intMaximumPositionUpdateLines Then
                    ' ----- We'll assume it is too large to even process.
                    lstCleanedRecords.Clear()
                    Return "The position update contains more than 55,000 lines."
                End If

                ' See whether we are dealing with the preamble
                If Not blnHaveHeader Then

                    ' ----- Make sure it is within the prefix limit
                    If strLine.Length > intMaximumPositionUpdateLineLength Then
                        ' Only preamble lines are length-checked here; record lines are checked by
                        ' the validators, where an overlong line is rejected instead of ending the
                        ' scan.
                        lstCleanedRecords.Clear()
                        Return "Position update preamble line " & intLineCounter.ToString _
                            & " is longer than 1,024 characters."
                    End If

                    Dim strCheckLine As String = strLine
                    ' A byte-order mark is removed from the first line only, so a header on line
                    ' one is still recognised when the body starts with one.
                    If intLineCounter = 1 Then strCheckLine = strCheckLine.TrimStart(ChrW(&HFEFF))
                    If strCheckLine.StartsWith(strPositionUpdateHeader, StringComparison.Ordinal) _
                            Then blnHaveHeader = True

                ElseIf strLine.Trim = "" Then
                    ' ------ We ignore pure blank lines.
                    intIgnoredRecords += 1

                ElseIf String.Equals(strLine.Trim, strPositionUpdateTruncatedNotice, StringComparison.Ordinal) Then
                    ' ----- The sender's visible summary is represented by the richer cleaned message lists.
                    intIgnoredRecords += 1

                ElseIf IsPositionRecordWithoutCoordinates(strLine) Then
                    ' ----- The server omits these from the cleaned message body as well.
                    intIgnoredRecords += 1

                Else

                    ' The record counter covers accepted and rejected lines but not ignored ones,
                    ' and it is the denominator of the 10% rule below.
                    intRecordCounter += 1
                    If intRecordCounter > intMaximumPositionUpdateRecords Then
                        lstCleanedRecords.Clear()
                        Return "The position update contains more than 50,000 records."
                    End If

                    Dim strLineError As String = ValidatePositionUpdateRecord(strLine, intLineCounter)

                    If strLineError = "" Then
                        lstCleanedRecords.Add(strLine)
                        intAcceptedRecords += 1
                    Else
                        intRejectedRecords += 1
                        ' Only the first validation error is kept and attached to the summary
                        ' reason.
                        If strFirstRecordingError = "" Then strFirstRecordingError = strLineError
                    End If

                End If

            Loop
        End Using

        ' ----- Banner record or too many ignored lines?
        If Not blnHaveHeader Then
            ' Without the header nothing can be trusted to be a record, so even lines that would
            ' have validated are discarded.
            lstCleanedRecords.Clear()
            Return "The position update has no recognized record header."
        End If

        ' Example: 11 rejected of 100 gives 110 > 100 and rejects the update, while 10 of 100
        ' gives 100 and passes. The 10L makes the product a Long so it cannot overflow.
        If intRecordCounter > 0 AndAlso intRejectedRecords * 10L > intRecordCounter Then
            lstCleanedRecords.Clear()
            Return "Rejected " & intRejectedRecords.ToString & " of " & intRecordCounter.ToString _
                & " position records (more than 10%). " & strFirstRecordingError
        End If

        Return ""

    End Function
    ''' <summary>
    ''' A no-position line must have the minimum length, no control characters, and the notice text
    ''' first found, at or after index 10, exactly at index 19.
    ''' </summary>
    Private Function IsPositionRecordWithoutCoordinates(strLine As String) As Boolean

        If strLine.Length < intMinimumNoPositionRecordLength Then Return False
        If strLine.Length > intMaximumPositionUpdateLineLength Then Return False
        For Each chrItem In strLine
            If Char.IsControl(chrItem) Then Return False
        Next

        Return strLine.IndexOf(strNoLatLongNotice, 10, StringComparison.Ordinal) = 19

    End Function
    ''' <summary>
    ''' Returns "" when a line is usable; otherwise it returns a reason naming the line. The length
    ''' floor guarantees that the coordinate substrings below, which end at indexes 35 and 46, are
    ''' in range.
    ''' </summary>
    Private Function ValidatePositionUpdateRecord(strLine As String, intLineNumber As Integer) As String

        ' ----- This routine validates that one position record is usable.

        Dim dblLatitude As Double
        Dim dblLongitude As Double

        If strLine.Length < intMinimumPositionRecordLength _
                Then Return "Position record on line " & intLineNumber.ToString _
                    & " is shorter than 67 characters."
        If strLine.Length > intMaximumPositionUpdateLineLength _
                Then Return "Position record on line " & intLineNumber.ToString _
                    & " is longer than 1,024 characters."

        For Each chrItem In strLine
            If Char.IsControl(chrItem) Then Return "Position record on line " & intLineNumber.ToString _
                & " contains a control character."
        Next

        ' Latitude is read from the nine characters at index 27 and longitude from the ten at
        ' index 37, the same columns ParseNearestNeighborLine reads.
        dblLatitude = Globals.ParseLatLong(strLine.Substring(27, 9))
        dblLongitude = Globals.ParseLatLong(strLine.Substring(37, 10))

        If Double.IsNaN(dblLatitude) OrElse Double.IsInfinity(dblLatitude) _
                OrElse dblLatitude < -90.0 OrElse dblLatitude > 90.0 _
                Then Return "Position record on line " & intLineNumber.ToString _
                    & " has an unusable latitude."
        If Double.IsNaN(dblLongitude) OrElse Double.IsInfinity(dblLongitude) _
            OrElse dblLongitude < -180.0 OrElse dblLongitude > 180.0 _
            Then Return "Position record on line " & intLineNumber.ToString _
                & " has an unusable longitude."

        Return ""

    End Function
    ''' <summary>
    ''' Reads a line that ValidatePositionUpdateRecord has already accepted. The fields are the
    ''' sender at indexes 0–9, latitude 27–35, longitude 37–46, date 49–64 and the comment from 67
    ''' on; the location source is always recorded as GridSquare.
    ''' </summary>
    Private Function ParseNearestNeighborLine(strFormName As String, strFormSubject As String, strMessageId As String, strLine As String) As FormRecord

        ' ----- This function reads in a line as formatted by the service report
        ' ----- for nearest-neighbor position reports and returns a FormRecord corresponding
        ' ----- to this information.

        Dim objNew As New FormRecord

        ' ----- This code is set up for one format snippet of the fixed-format output
        ' -----   message of the position report service.
        objNew.strFormName = strFormName
        objNew.strSubject = strFormSubject
        objNew.strMessageId = strMessageId
        objNew.strSender = CleanTrashCharacters(strLine.Substring(0, 10))
        ' A date that fails to parse becomes DateTime.MinValue, which date-range filters then
        ' treat as very old.
        objNew.dttDate = objSELSALORInterop.ParseGeneralDate(strLine.Substring(49, 16), DateTime.MinValue)
        objNew.dblLatitude = ParseLatLong(strLine.Substring(27, 9))
        objNew.dblLongitude = ParseLatLong(strLine.Substring(37, 10))
        objNew.strLocSource = LocSourceToString(LocationSource.GridSquare)
        objNew.strMGRS = objSELSALORInterop.LatitudeLongitudeToMGRS(objNew.dblLatitude, objNew.dblLongitude)

        ' ----- We build the Sender and Range values
        Dim objValue As New FormValue
        objValue.enmType = FormValueType.MultiValue
        objValue.strLabel = "Sender"
        objValue.strValue = objNew.strSender
        objNew.lstValues.Add(objValue)

        Dim objRange As FormValue = MakeRangeValue(objNew)
        If objRange IsNot Nothing Then objNew.lstValues.Add(objRange)

        ' ----- Build the comment
        objValue = New FormValue
        objValue.enmType = FormValueType.Text
        objValue.strLabel = "Comment"
        objValue.strValue = strLine.Substring(intMinimumPositionRecordLength).Trim
        objNew.lstValues.Add(objValue)

        Return objNew

    End Function
    ''' <summary>
    ''' Builds a "Range (mi)" or "Range (km)" number entry from the station's own position to the
    ''' record, with one decimal, for example 12.345 giving "12.3". It returns Nothing when either
    ''' coordinate is zero.
    ''' </summary>
    Private Function MakeRangeValue(objForm As FormRecord) As FormValue

        ' ----- This routine looks at the object and tries to build a Range entry for it

        If objForm.dblLatitude = 0.0 Or objForm.dblLongitude = 0.0 Then Return Nothing

        Dim objReply As New FormValue
        objReply.enmType = FormValueType.Number

        Dim objMe As LatitudeLongitude = GetOurPosition()

        Dim llPin As New LatitudeLongitude(True)
        llPin.dblLatitude = objForm.dblLatitude
        llPin.dblLongitude = objForm.dblLongitude

        ' RangeAndBearing returns kilometres, which is why only the miles branch multiplies by the
        ' conversion factor.
        Dim rbBearRange As RangeBearing = RangeAndBearing(objMe, llPin)

        ' ----- Convert to miles, if appropriate
        Dim dblDistance As Double = rbBearRange.dblRange
        If blnDistanceMiles Then
            objReply.strLabel = "Range (mi)"
            dblDistance = dblDistance * dblKmToMiles

            objReply.strValue = dblDistance.ToString("F1")
        Else
            objReply.strLabel = "Range (km)"
            objReply.strValue = dblDistance.ToString("F1")
        End If

        Return objReply

    End Function

#End Region
#Region "Pull form data from incoming message - new scheme"

    ''' <summary>
    ''' Turns FormData.txt text into a FormRecord, or returns Nothing when a budget limit is hit or
    ''' MapFileName is missing. It then resolves the location, sanity-checks the date, adds DYFI
    ''' answers, strips standard labels and adds Sender and Range.
    ''' </summary>
    Public Function ProcessFormDataSection(objMessage As Message, strData As String,
                                           Optional objBudget As AutomaticFormDataProcessingBudget = Nothing) As FormRecord

        ' ----- This process represents a new more streamlined scheme for directly grabbing
        ' ----- text from the FormData.txt of the message body at the incoming data integration phase.
        ' ----- Originally the code required the FormData.txt to be written to disk to be
        ' ----- handled by form data processing elsewhere.
        ' ----- It returns either a valid FormRecord or nothing if there was a problem.

        Dim objNew As New FormRecord
        objNew.strSubject = objMessage.Subject
        objNew.strMessageId = objMessage.MessageId

        ' ----- Add the message ID into the form values right away
        Dim objId As New FormValue
        ' The message's own ID is added first, so a later MessageId line in the data overrides it
        ' when GetStandardParameters applies labels in order.
        objId.strLabel = "MessageId"
        objId.strValue = objMessage.MessageId
        objId.enmType = FormValueType.Text
        objNew.lstValues.Add(objId)

        Dim objStrmRdr As New StringReader(strData)
        While True

            ' ----- Read the next line. Once we are empty we should be clear.
            Dim strLine As String = objStrmRdr.ReadLine
            If strLine Is Nothing Then Exit While
            ' Empty lines are skipped before the budget check, so they cost nothing against the
            ' budget.
            If strLine = "" Then Continue While

            Dim strLimitReason As String = ""
            ' The budget is charged per line length, and once it runs out the whole record is
            ' abandoned instead of being stored half-read.
            If objBudget IsNot Nothing AndAlso Not objBudget.TryConsumeLine(strLine.Length, strLimitReason) Then
                EventsLog("*** Skipped automatic FormData.txt processing for message " _
                    & objMessage.MessageId & ": " & strLimitReason, True)
                Return Nothing
            End If

            ' ----- We at least add the value to our list
            Dim objEntry As FormValue = ParseFormValue(strLine, objBudget, strLimitReason)
            ' ParseFormValue can also fail the choice budget; it reports that through
            ' strLimitReason while returning Nothing, so the reason is checked rather than the
            ' result.
            If strLimitReason <> "" Then
                EventsLog("*** Skipped automatic FormData.txt processing for message " _
                    & objMessage.MessageId & ": " & strLimitReason, True)
                Return Nothing
            End If
            If objEntry IsNot Nothing Then objNew.lstValues.Add(objEntry)

        End While

        GetStandardParameters(objNew, objNew.lstValues)

        ' ---- Assume that we need a MapFileName entry to get the FormSet
        If objNew.strFormName = "" Then
            EventsLog("*** Form data missing MapFileName entry for message " _
                      & objMessage.MessageId, True)
            Return Nothing
        End If

        ' ----- We need to add a Sender entry if not there
        If objNew.strSender = "" Then objNew.strSender = objMessage.Sender

        ' ----- For the location discussion, we are modifying the original subroutine ParseFormDataFile
        SetFormLocation(objNew, objMessage)

        ' ----- Make sure the date is reasonable.
        Dim tspDiff As TimeSpan = objNew.dttDate - objMessage.MessageDate
        ' A form date more than 10,000 hours (about 417 days) away from the message date in either
        ' direction is replaced by the message date, which also covers dates that failed to parse.
        If Math.Abs(tspDiff.TotalHours) > 10000.0 Then objNew.dttDate = objMessage.MessageDate

        ' ----- Same with the ParseDYFIjson subroutine.
        If objNew.strFormName = "DYFI Map" Then ParseDYFIjson(objNew, objMessage)

        ' ----- Get our working list ready to go
        Dim lstNew As New List(Of FormValue)

        ' ----- Only store "parsed out" standard values -- original entries
        ' -----     are found by saving FormData.txt with records
        For Each objValue In objNew.lstValues
            ' Standard labels live in typed fields from here on, and MakeFormDataFileRecord writes
            ' them once, so keeping them in lstValues would store them twice.
            If Not aryStandardFormColumns.Contains(objValue.strLabel) Then lstNew.Add(objValue)
        Next

        ' ----- Parse out the standard columns -- most no longer needed
        objNew.lstValues = lstNew

        ' ----- Add in the sender and range information
        AddSenderAndRange(objNew)

        Return objNew

    End Function
    ''' <summary>
    ''' Decides the coordinates and the location source for a new record, then recomputes its MGRS.
    ''' A record with a missing coordinate takes alternate coordinates. A record with a position
    ''' keeps it, unless its source is a grid square, or it is a DYFI record with no source, and a
    ''' more precise alternate is available.
    ''' </summary>
    Private Sub SetFormLocation(objForm As FormRecord, objMessage As Message)

        ' ----- This routine makes sure we get an accurate location for the
        ' ----- form record before moving it on to data records.

        ' ----- Start by assuming the location source is not specified
        Dim enmLoc As LocationSource = LocationSource.Unspecified

        ' ----- If we don't have a location, then we try to look further.
        ' ----- If the specified location is GridSquare, we change it to
        ' ----- either GPS, KnownPosition or an address lookup.
        If objForm.dblLatitude = 0.0 Or objForm.dblLongitude = 0.0 Then
            ' If no valid alternate is found, the coordinates stay zero and the source stays
            ' Unspecified, so the record is stored but not mapped.
            Dim llpTest As LatitudeLongitude = GetAlternateCoordinates(objForm, objMessage)
            If llpTest IsNot Nothing AndAlso llpTest.blnValid Then
                objForm.dblLatitude = llpTest.dblLatitude
                objForm.dblLongitude = llpTest.dblLongitude
                enmLoc = llpTest.enmLocSource
            End If
        Else

            ' ----- We already have a valid location.

            ' ----- Get the existing source if there is one.
            ' ----- While this is more pronounced in the Daily Plan form, let's assume that
            ' ----- these key value names are valid for all forms.
            Dim strLocSource As String = objForm.GetFieldValue("Source of coordinates", 0)
            ' The first non-empty value among these four labels is taken as the record's stated
            ' source.
            If strLocSource = "" Then strLocSource = objForm.GetFieldValue("Location_Source", 0)
            If strLocSource = "" Then strLocSource = objForm.GetFieldValue("Location source", 0)
            If strLocSource = "" Then strLocSource = objForm.GetFieldValue("Location Source", 0)

            ' And binds tighter than Or, so this branch runs when the source is empty on a DYFI
            ' Map record, or when any record's source mentions "grid square" in any case.
            If strLocSource = "" And objForm.strFormName = "DYFI Map" Or strLocSource.ToLower.Contains("grid square") Then

                enmLoc = LocationSource.GridSquare

                ' ----- This pulls a Gridsquare location
                Dim llpTest As LatitudeLongitude = GetAlternateCoordinates(objForm, objMessage)

                ' ----- If the location database version can supply street level information
                ' ----- we will use the converted value rather than the grid square value.
                If llpTest IsNot Nothing AndAlso llpTest.blnValid _
                    AndAlso (llpTest.enmLocSource = LocationSource.GPS _
                    Or llpTest.enmLocSource = LocationSource.Specified _
                    Or llpTest.enmLocSource = LocationSource.AddressLookup) Then

                    ' ----- Replace GridSquare source location with GPS, (Known) Position or address location

                    objForm.dblLatitude = llpTest.dblLatitude
                    objForm.dblLongitude = llpTest.dblLongitude
                    enmLoc = llpTest.enmLocSource

                    ' The replacement source is added as a field only when none exists, which
                    ' keeps one "Source of coordinates" entry per record.
                    If objForm.GetFieldValue("Source of coordinates", 0) = "" Then
                        AddFormValue(objForm, "Source of coordinates:T=" & LocSourceToString(llpTest.enmLocSource))
                    End If

                End If

            ElseIf strLocSource <> "" Then

                ' ----- Convert the source to a location
                Select Case strLocSource.ToLower
                    ' Unrecognised source text leaves enmLoc as Unspecified, while the coordinates
                    ' themselves are kept.
                    Case "form entry" : enmLoc = LocationSource.FormEntry
                    Case "gps" : enmLoc = LocationSource.GPS
                    Case "specified", "user specified" : enmLoc = LocationSource.Specified
                    Case "grid square" : enmLoc = LocationSource.GridSquare

                End Select

            Else
                ' With no stated source, the header location is consulted only for its source
                ' type; the form's own coordinates are kept.
                Dim llpTest As LatitudeLongitude = ParseHeaderLocation(objMessage, False)
                If llpTest IsNot Nothing AndAlso llpTest.blnValid Then enmLoc = llpTest.enmLocSource
            End If

        End If

        objForm.strLocSource = LocSourceToString(enmLoc)

        ' The MGRS is recomputed whenever a position exists, so it always matches any coordinates
        ' replaced above.
        If objForm.dblLatitude <> 0 And objForm.dblLongitude <> 0 Then objForm.strMGRS = objSELSALORInterop.LatitudeLongitudeToMGRS(objForm.dblLatitude, objForm.dblLongitude)

    End Sub

    ''' <summary>
    ''' Returns the header location when it is GPS or user-specified. Otherwise it tries an address
    ''' lookup and falls back to the header result, which may be a grid square or Nothing, when the
    ''' lookup yields nothing.
    ''' </summary>
    Public Function GetAlternateCoordinates(objForm As FormRecord, objMessage As Message) As LatitudeLongitude

        ' ----- Look for grid square coordinates
        Dim llpPos As LatitudeLongitude = ParseHeaderLocation(objMessage, False)

        ' ----- If we did not get a good form, try the Longitude and Latitude
        If llpPos Is Nothing OrElse (llpPos.enmLocSource <> LocationSource.GPS _
            And llpPos.enmLocSource <> LocationSource.Specified) Then

            ' ----- Try the address instead, if present
            Dim llpTest As LatitudeLongitude = GetLocationFromAddress(objForm)
            If llpTest IsNot Nothing Then llpPos = llpTest
        End If

        Return llpPos

    End Function
    ''' <summary>
    ''' Pulls the JSON between the begin and end markers, which are matched without regard to case,
    ''' and adds each answer as a labelled field. It then fills in a missing address, coordinates,
    ''' felt status, intensity and date. It returns False, leaving the record unchanged, when there
    ''' is no body, no markers or unreadable JSON.
    ''' </summary>
    Public Function ParseDYFIjson(objForm As FormRecord, objMessage As Message) As Boolean

        ' ----- This routine reads the JSON block of a DYFI earthquake report message
        ' ----- and adds its answers to the form record.

        Const strDYFIjsonBegin As String = "--- BEGIN JSON ---"
        Const strDYFIjsonEnd As String = "--- END JSON ---"

        Dim json As DYFIform = Nothing

        ' ----- If we don't have a message body, do nothing.
        If String.IsNullOrEmpty(objMessage.Body) Then Return False

        Dim intJsonStart As Integer = objMessage.Body.IndexOf(strDYFIjsonBegin, StringComparison.OrdinalIgnoreCase)
        If intJsonStart < 0 Then Return False

        intJsonStart += strDYFIjsonBegin.Length
        ' The end marker is searched for only after the begin marker, so an end marker placed
        ' before the begin marker counts as missing.
        Dim intJsonfinish As Integer = objMessage.Body.IndexOf(strDYFIjsonEnd, intJsonStart, StringComparison.OrdinalIgnoreCase)
        If intJsonfinish < 0 Then
            EventsLog("*** Unable to parse DYFI JSON for message " & objMessage.MessageId _
                      & ": the end marker is missing or precedes the begin marker.", True)
            Return False
        End If

        Dim strJson As String = objMessage.Body.Substring(intJsonStart,
                              intJsonfinish - intJsonStart).Trim

        ' ----- It may make sense to pre-process our existing records to improve Json recognition.

        Try
            ' Deserialisation errors are caught and reported as False, so a malformed block never
            ' stops the form record from being stored.
            json = JsonSerializer(Of DYFIform).DeSerialize(strJson)
        Catch
            Return False
        End Try

        If json Is Nothing Then Return False

        ' Each answer carries its choice list in the label, for example "inside,outside". The raw
        ' JSON value is stored even when it is not among the choices, and AnalyzeColumns then adds
        ' it to the column's value list.
        AddFormValue(objForm, "What was your situation during the earthquake:M:inside,outside=" _
                     & json.fldSituation_situation)
        AddFormValue(objForm, "If you were inside a building, what floor were you on:M:underground,ground,floor2,floor3=" _
                     & json.fldSituation_floor)
        AddFormValue(objForm, "If you were inside a building, how tall was it:M:story1,story2,story3=" _
                     & json.fldSituation_structureStories)
        AddFormValue(objForm, "Were you asleep:M:no,slept,woke=" _
                     & json.fldSituation_sleep)

        ' ----- Add information common to other ham forms
        AddFormValue(objForm, "How would you describe the shaking:M:Not Specified,Not felt,Weak,Mild,Moderate,Strong,Violent" _
                     & "=" & json.fldExperience_shaking)
        AddFormValue(objForm, "How did you react:M:0,1,2" _
                     & "=" & json.fldExperience_reaction)
        AddFormValue(objForm, "How did you respond:M:no_action,doorway,duck,ran_outside" _
                     & "=" & json.fldExperience_response)
        AddFormValue(objForm, "Was it difficult to stand and/or walk:M:0,1" _
                     & "=" & json.fldExperience_stand)

        AddFormValue(objForm, "Did you notice any swinging of doors or other free-hanging objects:M:0,1 slight, 1 violent" _
                     & "=" & json.fldEffects_doors)
        AddFormValue(objForm, "Did you hear creaking or other noises:M:0,1 slight, 1 loud" _
                     & "=" & json.fldEffects_sounds)
        AddFormValue(objForm, "Did objects rattle, topple over, or fall off shelves:M:" _
                     & "Not specified,No,Rattled slightly,Rattled loudly,A few toppled or fell off,Many fell off,Nearly everything fell off" _
                     & "=" & json.fldEffects_shelved)
        AddFormValue(objForm, "Did pictures on walls move or get knocked askew:M:" _
                     & "0,1 did_not_fall,1 some_fell" _
                     & "=" & json.fldEffects_pictures)
        AddFormValue(objForm, "Did any furniture or appliances slide, topple over, or become displaced:M:" _
                     & "Not specified,0,1" _
                     & "=" & json.fldEffects_furniture)
        AddFormValue(objForm, "Was a heavy appliance affected:M:0,fell,shifted,shifted_foot,overturned" _
                     & "=" & json.fldEffects_appliances)
        AddFormValue(objForm, "Were free-standing walls or fences damaged:M:0,cracked,fell_partial,fell_complete" _
                     & "=" & json.fldEffects_walls)

        AddFormValue(objForm, "Was there any damage to the building:M:YES,NO=" & json.BuildingDamage)
        AddFormValue(objForm, "Language:M=" & json.language)
        AddFormValue(objForm, "User ID:T=" & json.user_id)
        AddFormValue(objForm, "User ID type:M=" & json.user_id_type)
        AddFormValue(objForm, "Tortatra form version:T=" & json.form_version)

        ' Each damage key becomes a Yes/No field. Yes means the key occurs as a substring of
        ' d_text, so for example "_crackmin,_porch" marks only those two items Yes.
        AddBuildingDamage(objForm, json, "_crackmin", "Hairline cracks in walls")
        AddBuildingDamage(objForm, json, "_crackwallfew", "A few large cracks in walls")
        AddBuildingDamage(objForm, json, "_crackwallmany", "Many large cracks in walls")
        AddBuildingDamage(objForm, json, "_tilesfell", "Ceiling tiles or lighting fixtures fell")
        AddBuildingDamage(objForm, json, "_crackchim", "Cracks in chimney")
        AddBuildingDamage(objForm, json, "_crackwindows", "One or several cracked windows")
        AddBuildingDamage(objForm, json, "_brokenwindows", "Many windows cracked or some broken out")
        AddBuildingDamage(objForm, json, "_masonryfell", "Masonry fell from block or brick wall(s)")
        AddBuildingDamage(objForm, json, "_majoroldchim", "Old chimney, major damage or fell down")
        AddBuildingDamage(objForm, json, "_majormodernchim", "Modern chimney, major damage or fell down")
        AddBuildingDamage(objForm, json, "_tiltedwall", "Side walls tilted over/collapsed completely")
        AddBuildingDamage(objForm, json, "_porch", "Separation of porch, balcony, or other addition from building")
        AddBuildingDamage(objForm, json, "_move", "Building permanently shifted over foundation")

        ' ----- Add the address if it is not already set
        If objForm.strAddress = "" And json.ciim_mapAddress <> "" Then
            ' The JSON address is used only when the record has none, and the Address field is
            ' added only if it is not already present.
            objForm.strAddress = CleanTrashCharacters(json.ciim_mapAddress)
            If objForm.GetFieldValue("Address", 0) = "" Then AddFormValue(objForm, "Address:T=" & objForm.strAddress)
        End If


        ' JSON coordinates fill only coordinates that are still zero and never overwrite a
        ' position the form already gave.
        If json.ciim_mapLat <> "" And objForm.dblLatitude = 0 Then
            objForm.dblLatitude = ConvertStringToDouble(json.ciim_mapLat, "ParseDYFIjson Latitude")
        End If
        If json.ciim_mapLon <> "" And objForm.dblLongitude = 0 Then
            objForm.dblLongitude = ConvertStringToDouble(json.ciim_mapLon, "ParseDYFIjson Longitude")
        End If
        IgnoreInvalidFormCoordinates(objForm, objMessage.MessageId)

        ' ----- There are some NA stations improperly offering locations
        ' ----- in the Chinese sea and on the Marshall Islands.
        ' ----- Assume that this south-easaterly or north-westerly location
        ' ----- and a North American callsign does not jive.
        ' ----- Check for a possibly false coordinate.
        Dim blnGetButcheredAddress As Boolean = False
        ' A position in the eastern or southern hemisphere paired with a North American callsign
        ' is treated as suspect, which forces the address lookup below when an address exists.
        ' Example: longitude 120.5 from such a callsign triggers it.
        If (objForm.dblLongitude > 0.0 Or objForm.dblLatitude < 0.0) _
            And objForm.strSender <> "" _
            AndAlso objSELSALORInterop.NorthAmericanCallsign(objForm.strSender) Then
            blnGetButcheredAddress = True
        End If

        ' ----- If the other station listed only an address, then we'll set the coordinates based on the address
        If objForm.strAddress <> "" AndAlso
            (objForm.dblLongitude = 0.0 Or objForm.dblLatitude = 0.0 Or blnGetButcheredAddress _
                Or objForm.strLocSource = "" Or objForm.strLocSource.ToLower.Contains("grid square")) _
                AndAlso objSELSALORInterop.HaveInternetConnection("FormData.ParseDYFIjson", False) Then

            ' ----- Get the coordinates from the address
            Dim objLatLong As TortatraInterop.Enumerations.LatitudeLongitude = objSELSALORInterop.AddressToCoordinates(objForm.strAddress)
            ' A failed or invalid lookup leaves the earlier coordinates and source unchanged.
            If objLatLong IsNot Nothing Then
                If objLatLong.blnValid Then
                    ' ----- So far, so good!
                    objForm.dblLatitude = objLatLong.dblLatitude
                    objForm.dblLongitude = objLatLong.dblLongitude

                    ' ----- Set the location source
                    objForm.strLocSource = LocSourceToString(LocationSource.AddressLookup)

                    ' ----- Add the new locaion source info if not already set
                    If objForm.GetFieldValue("Source of coordinates", 0) = "" Then AddFormValue(objForm, "Source of coordinates:T=" &
                        LocSourceToString(LocationSource.AddressLookup))

                    ' ----- We have to update the mgrs
                    objForm.strMGRS = objSELSALORInterop.LatitudeLongitudeToMGRS(objForm.dblLatitude, objForm.dblLongitude)

                End If
            End If
        End If

        ' ----- Make sure we have recorded whether the earthquake was felt or not
        If objForm.GetFieldValue("Was earthquake felt", 0) = "" Then
            ' Any felt value other than "1", including an empty one, is recorded as "No".
            Dim strEarthFelt As String = "No"
            If json.fldSituation_felt = "1" Then strEarthFelt = "Yes"
            AddFormValue(objForm, "Was earthquake felt:M:Yes,No=" & strEarthFelt)
        End If

        If objForm.GetFieldValue("Estimated numeric intensity(Modified Mercalli Scale)", 0) = "" _
            And json.mapmmscale <> "" Then
            ' ----- Missing mmscale
            AddFormValue(objForm, "Estimated numeric intensity(Modified Mercalli Scale):N=" & json.mapmmscale)
        End If


        ' ----- Make sure we have a date.
        If objForm.dttDate = Nothing Then objForm.dttDate = objSELSALORInterop.ParseGeneralDate(json.ciim_time, DateTime.MinValue)

        Return True

    End Function
    ''' <summary>
    ''' Adds one Yes/No field for a damage key; an empty or missing d_text gives "No" for every
    ''' item.
    ''' </summary>
    Private Sub AddBuildingDamage(objForm As FormRecord, objDYFI As DYFIform, strItem As String, strLabel As String)

        Dim strData As String
        If Not String.IsNullOrEmpty(objDYFI.d_text) AndAlso objDYFI.d_text.Contains(strItem) Then
            strData = "Yes"
        Else
            strData = "No"
        End If

        AddFormValue(objForm, strLabel & ":M:Yes,No=" & strData)

    End Sub

    ''' <summary>
    ''' Entries without "=" are ignored. Example: "Language:M=en" becomes a multi-value field with
    ''' no choices.
    ''' </summary>
    Private Sub AddFormValue(objForm As FormRecord, strEntry As String)

        ' ----- This routine adds a conventional string value entry to the FormRecord.
        ' -----   strEntry in the format     MapFileName:T=Fred
        ' ----- We ignore entries without an equals sign.
        Dim objEntry As FormValue = ParseFormValue(strEntry)
        If objEntry IsNot Nothing Then objForm.lstValues.Add(objEntry)

    End Sub
    ''' <summary>
    ''' Parses with no budget; the limit reason is discarded because it can only be set when a
    ''' budget is given.
    ''' </summary>
    Private Function ParseFormValue(strEntry As String) As FormValue

        Dim unlimitedCaller As String = ""
        Return ParseFormValue(strEntry, Nothing, unlimitedCaller)

    End Function
    ''' <summary>
    ''' Splits "Label:Type:choice1,choice2=Value" at the first "=", so the value may itself contain
    ''' "=", and any pipe in the value becomes a space. Example: "Location source:M:Form
    ''' entry,GPS=GPS" gives a multi-value field with choices Form entry and GPS and the value GPS.
    ''' </summary>
    Private Function ParseFormValue(strEntry As String, objBudget As AutomaticFormDataProcessingBudget,
                                    ByRef strLimitReason As String) As FormValue

        strLimitReason = ""

        ' ----- Note: convert entry "Sender:T=" to have an override of multivalue

        ' ----- Split the strEntry at the first equals value
        Dim intSplit As Integer = strEntry.IndexOf("="c)
        ' Returns Nothing when there is no "=", or when "=" is the first character, which would
        ' leave an empty label.
        If intSplit <= 0 Then Return Nothing

        Dim objNew As New FormValue

        Dim strData As String = strEntry.Substring(0, intSplit).Trim
        Dim strValue As String = strEntry.Substring(intSplit + 1).Replace("|"c, " "c).Trim

        ' ----- Now split the data on the colon
        Dim arEntries() As String = strData.Split(":"c)
        Dim strLabel As String = arEntries(0).Trim

        ' A label named Sender is always multi-value so it can be filtered by station. Under
        ' Option Compare Text a lowercase "m" or "n" also selects its type, and anything else, or
        ' no type at all, means Text.
        If arEntries.Count >= 2 Then

            ' ----- Single colon specifies just the type
            If arEntries(1).Trim = "M" Or strLabel = "Sender" Then
                objNew.enmType = FormValueType.MultiValue
            ElseIf arEntries(1) = "N" Then
                objNew.enmType = FormValueType.Number
            Else
                objNew.enmType = FormValueType.Text
            End If

            ' ----- Any second colon specifies the choices
            If arEntries.Count >= 3 Then
                If objBudget IsNot Nothing Then
                    ' Choices are counted by commas before splitting, so an oversized list is
                    ' refused by the budget before any list is built.
                    Dim intPotentialChoices As Integer = 1
                    For Each chrCandidate In arEntries(2)
                        If chrCandidate = ","c Then intPotentialChoices += 1
                    Next
                    If Not objBudget.TryConsumeChoices(intPotentialChoices, strLimitReason) Then Return Nothing
                End If
                For Each entry In arEntries(2).Split(","c)
                    ' Empty choices and choices that start with "-" are left out of the list.
                    If entry Is Nothing OrElse entry.Trim = "" OrElse entry.StartsWith("-") Then Continue For
                    objNew.lstChoices.Add(entry.Trim)
                Next
            End If

        Else
            objNew.enmType = FormValueType.Text
        End If

        objNew.strLabel = strLabel

        ' ----- Cleaning the sender here guarantees that the sender value is
        ' ----- interpreted correctly as the sender, even if the sender entry
        ' ----- is (wrongly) a multivalue.
        If strLabel = "Sender" Then
            ' The sender value is cleaned whatever type it was given, so filters and the Sender
            ' field compare the same text.
            objNew.strValue = CleanTrashCharacters(strValue)
        Else
            objNew.strValue = strValue
        End If

        Return objNew

    End Function
#End Region
#Region "Setup Columns & Filters - for interpreting form data"

    ''' <summary>
    ''' Rebuilds columns only when none exist or new records have arrived, so repeated output writes
    ''' reuse the existing analysis.
    ''' </summary>
    Public Sub SetupColumns(objFormSet As FormSet)

        If objFormSet.dicColumns Is Nothing Or objFormSet.blnNeedColUpdate Then
            AnalyzeColumns(objFormSet)
        End If

    End Sub
    ''' <summary>
    ''' Rebuilds dicColumns from every record's labels. A column's type is fixed by the first record
    ''' that has the label, and text columns default to the "*" operator. Multi-value columns
    ''' collect the union of declared choices and actual values into a sorted lstValues. The
    ''' SortedDictionary keeps columns in name order, which sets the column order of CSV and KML
    ''' output.
    ''' </summary>
    Public Sub AnalyzeColumns(objFormSet As FormSet)

        ' ----- Make sure we start clean
        objFormSet.dicColumns = New SortedDictionary(Of String, FormColumn)

        SyncLock objFormDataLock

            Dim objCol As FormColumn

            ' ----- Go through all known entries, capture columns
            Try

                For Each objItem In objFormSet.lstRecords
                    For Each objValue In objItem.lstValues
                        If Not objFormSet.dicColumns.ContainsKey(objValue.strLabel) Then
                            ' ----- Add column for first time
                            objCol = New FormColumn
                            objCol.strName = objValue.strLabel
                            objCol.enmType = objValue.enmType
                            If objCol.enmType = FormValueType.Text Then objCol.strSelectOperator = "*"
                            objCol.strColor = objFormData.strNoSelectColor
                            objFormSet.dicColumns.Add(objValue.strLabel, objCol)
                        Else
                            objCol = objFormSet.dicColumns(objValue.strLabel)
                        End If

                        ' ----- Check to see if objCol is a multivalue and needs to be added to
                        If objCol.enmType = FormValueType.MultiValue Then

                            ' ----- If we are not tracking the values yet
                            If objCol.dicValues Is Nothing Then objCol.dicValues = New SortedDictionary(Of String, String)

                            ' ----- Add in any mentioned value to the columns dictionary list.
                            For Each objChoice In objValue.lstChoices
                                ' Declared choices are added even when no record uses them, so
                                ' filter lists can offer every option a form defines.
                                If Not objCol.dicValues.ContainsKey(objChoice) Then objCol.dicValues.Add(objChoice, "")
                            Next

                            ' ----- Not all choices need be mentioned, so we check the data value
                            If Not objCol.dicValues.ContainsKey(objValue.strValue) Then _
                                objCol.dicValues.Add(objValue.strValue, "")

                        End If
                    Next
                Next

            Catch ex As Exception
                Exceptions("[FormData.AnalyzeColumns Check known columns] exception: " & ex.Message, True)
            End Try

            ' ----- Assign values as needed to the columns
            Try

                For Each objItem In objFormSet.dicColumns

                    Dim objFormColumn As FormColumn = objItem.Value

                    If objFormColumn.enmType = FormValueType.MultiValue Then
                        ' The temporary dictionary only removed duplicates; its keys become the
                        ' sorted list, and it is released once that list is built.
                        objFormColumn.lstValues = New List(Of String)
                        For Each objValue In objFormColumn.dicValues
                            objFormColumn.lstValues.Add(objValue.Key)
                        Next
                        objFormColumn.dicValues = Nothing
                    End If

                Next

            Catch ex As Exception
                Exceptions("[FormData.AnalyzeColumns Finish col info] exception: " & ex.Message, True)
            End Try

            ' The flag is cleared only after both passes, even if one of them logged an exception
            ' and left the columns partly built.
            objFormSet.blnNeedColUpdate = False

        End SyncLock

    End Sub
    ''' <summary>
    ''' Loads the display options and per-column selections from the form's ini file over freshly
    ''' analysed columns, then reapplies the current named filter, so saved filters take priority
    ''' over the ini values.
    ''' </summary>
    Public Sub SetupFilterSelections(objFormSet As FormSet)

        ' ----- This loads up the filter information for the Form Set as set up on the last iteration

        objFormSet.OpenIniFile()
        SetupColumns(objFormSet)

        ' ----- General filter information
        objFormSet.blnEnableMapFilters = objFormSet.objIniFile.GetBoolean("Main", "Enable Map Filters", True)
        objFormSet.blnFilterTextFields = objFormSet.objIniFile.GetBoolean("Main", "Filter text fields", False)
        objFormSet.blnFilterSummary = objFormSet.objIniFile.GetBoolean("Main", "Filter Summary", False)
        objFormSet.blnFilterCSV = objFormSet.objIniFile.GetBoolean("CSV File", "Filter CSV", False)
        objFormSet.blnFilterKML = objFormSet.objIniFile.GetBoolean("CSV File", "Filter KML", False)
        objFormSet.blnFilterExport = objFormSet.objIniFile.GetBoolean("Export File", "Filter Export", False)
        objFormSet.blnMustMatchAll = objFormSet.objIniFile.GetBoolean("Main", "Must Match All", False)
        objFormSet.enmDateLimit = objFormSet.objIniFile.GetInteger("Main", "Date Limit Map", 0)
        objFormSet.intDisplayHours = objFormSet.objIniFile.GetInteger("Main", "Display Hours", 0)
        objFormSet.blnLimitStartDateMap = objFormSet.objIniFile.GetBoolean("Main", "Limit Start Date Map", True)
        objFormSet.blnLimitEndDateMap = objFormSet.objIniFile.GetBoolean("Main", "Limit End Date Map", True)
        ' With no stored range, the map date range defaults to the last 24 hours.
        objFormSet.dttStartDateMap = objFormSet.objIniFile.GetDateTime("Main", "Start Date Map",
                                            DateTime.Now.AddHours(-24.0))
        objFormSet.dttEndDateMap = objFormSet.objIniFile.GetDateTime("Main", "End Date Map",
                                            DateTime.Now)

        For Each objItem In objFormSet.dicColumns

            Dim objCol As FormColumn = objItem.Value

            ' ----- We set the defaults based on our column type.
            If objCol.enmType = FormValueType.MultiValue Then
                ' Every call resets each column's select value before reading the ini file, so a
                ' column with no ini entry starts unfiltered.
                objCol.strSelectValue = strNoMatch
            Else
                objCol.strSelectValue = ""
            End If

            ' ----- Assume the column is located in the main map display
            Dim aryMain() As String = objFormSet.objIniFile.GetString("Map Selection", objCol.strName, "").Split("|"c)
            ' The stored text is "value|colour|operator", for example "Strong|Red|GE" meaning
            ' value Strong, colour Red and operator ">=". An older "True" or "False" in the colour
            ' slot maps to Red or the default colour.
            If aryMain.Count >= 2 Then
                objCol.strSelectValue = aryMain(0)
                If aryMain(1) = "True" Then
                    ' ----- Legacy booleans map to a color.
                    objCol.strColor = "Red"
                ElseIf aryMain(1) = "False" Then
                    objCol.strColor = strNoSelectColor
                Else
                    objCol.strColor = aryMain(1)
                End If
            End If

            If aryMain.Count >= 3 Then
                Select Case aryMain(2)
                    Case "LT" : objCol.strSelectOperator = "<"
                    Case "LE" : objCol.strSelectOperator = "<="
                    Case "EQ" : objCol.strSelectOperator = "="
                    Case "NE" : objCol.strSelectOperator = "<>"
                    Case "GE" : objCol.strSelectOperator = ">="
                    Case "GT" : objCol.strSelectOperator = ">"
                    Case "STAR" : objCol.strSelectOperator = "*"
                    Case "NOTSTAR" : objCol.strSelectOperator = objFormData.strNoMatchTextFilter
                End Select
            End If

            Dim blnIncludeInSummaryDefault As Boolean = (objCol.enmType <> FormValueType.Text)
            ' Multi-value and number columns are in the summary by default, and text columns are
            ' not.
            objCol.blnIncludeInSummary = objFormSet.objIniFile.GetBoolean("Summary Selection", objCol.strName, blnIncludeInSummaryDefault)

        Next

        ' ----- If we have a current filter set, use it.
        If objFormSet.strCurrentFilter <> "" Then SetFormFilter(objFormSet, objFormSet.strCurrentFilter)

    End Sub
    ''' <summary>
    ''' Copies a saved filter's display options and column settings onto the set. Columns the filter
    ''' does not mention keep their current settings, and unknown names leave the set untouched and
    ''' return a message. A non-name clears all selections.
    ''' </summary>
    Public Function SetFormFilter(objFormSet As FormSet, strFilterName As String) As String

        ' ----- This routine resets the filter information in the spreadsheet based on the
        ' ----- selected filter.

        If Not IsFilterName(strFilterName) Then
            objFormSet.strCurrentFilter = ""
            ClearFilterSelections(objFormSet)
            Return ""
        End If

        ' ----- We will assume the filter name is correct.
        Dim objSet As FilterSet = Nothing
        For Each objOption In objFormSet.lstFilterSet
            If objOption.strFilterName = strFilterName Then
                objSet = objOption
                Exit For
            End If
        Next
        If objSet Is Nothing Then Return "No such filter set: " & strFilterName

        Try

            ' ----- Keep a copy of the current filter name
            objFormSet.strCurrentFilter = strFilterName

            ' ----- General filter information
            objFormSet.strDefaultColor = objSet.strDefaultColor
            objFormSet.strMultiColor = objSet.strMultiColor
            objFormSet.strHomeColor = objSet.strHomeColor

            objFormSet.blnShowAllPoints = objSet.blnShowAllPoints
            objFormSet.blnFilterTextFields = objSet.blnFilterTextFields
            objFormSet.blnMustMatchAll = objSet.blnMustMatchAll
            objFormSet.enmDateLimit = objSet.enmDateLimit
            objFormSet.intDisplayHours = objSet.intDisplayHours
            objFormSet.blnLimitStartDateMap = objSet.blnLimitStartDateMap
            objFormSet.blnLimitEndDateMap = objSet.blnLimitEndDateMap
            objFormSet.dttStartDateMap = objSet.dttStartDateMap
            objFormSet.dttEndDateMap = objSet.dttEndDateMap

            ' ----- First, we cycle through our columns looking for preset column choices
            For Each objItem In objFormSet.dicColumns
                ' Column names are compared after upper-casing, so a filter saved before a
                ' column's case changed still applies to it.
                Dim objCol As FormColumn = objItem.Value

                Dim objFound As FilterItem = Nothing
                For Each objOption In objSet.lstFilterItems
                    If objCol.strName.ToUpper = objOption.strColumnName.ToUpper Then
                        objFound = objOption
                        Exit For
                    End If
                Next

                ' ----- Assign what is found
                If objFound IsNot Nothing Then
                    objCol.strSelectOperator = objFound.strSelectOperator
                    objCol.strSelectValue = objFound.strSelectValue
                    objCol.strColor = objFound.strColor
                End If

            Next

            ' ----- Done!
            Return ""

        Catch
            Exceptions("FormData.SetFormFilter exception: " & Err.Description, True)
            Return "Exception setting filter: " & Err.Description
        End Try

    End Function
    ''' <summary>
    ''' Restores the default colours and shows all points. Each column is set to no value, the
    ''' default colour, and the "*" operator for text or "=" for other types.
    ''' </summary>
    Public Sub ClearFilterSelections(objFormSet As FormSet)

        ' ------ This clears all the filter selections which then are replaced based on the next filter.

        objFormSet.strDefaultColor = "Blue"
        objFormSet.strMultiColor = "White"
        objFormSet.strHomeColor = "Green"

        objFormSet.blnShowAllPoints = True

        For Each objItem In objFormSet.dicColumns
            Dim objCol As FormColumn = objItem.Value
            objCol.strSelectValue = ""
            objCol.strColor = strNoSelectColor
            If objCol.enmType = FormValueType.Text Then
                objCol.strSelectOperator = "*"
            Else
                objCol.strSelectOperator = "="
            End If
        Next

    End Sub

    ''' <summary>
    ''' Decides whether one record is drawn and in what pin colour. It applies the date limit,
    ''' requires a position, returns the default pin when filters are off or nothing is selected,
    ''' and otherwise evaluates every column the record carries.
    ''' </summary>
    Public Function CheckFormDataSelected(objForm As FormRecord, objFormSet As FormSet) As MarkerState

        ' ------ This routine checks the selections versus the form data and informs us if the current form
        ' ------    gets plotted on the map
        ' ----- Note that columns that are not listed in the summary selection list have a ColSelectType of "*"

        Dim objMarkerState As New MarkerState

        ' ---- Check Date
        Select Case objFormSet.enmDateLimit

            ' A limit of 0 hours means no age limit; otherwise, for example with 24 hours, a
            ' record dated 30 hours before UtcNow is hidden.
            Case FormMapRangeType.HoursOld
                ' ----- We have no time limit, or the given point is on time.

                If (DateTime.UtcNow - objForm.dttDate).TotalHours > objFormSet.intDisplayHours _
                    And objFormSet.intDisplayHours <> 0 Then
                    objMarkerState.blnShowMarker = False
                    Return objMarkerState
                End If

                ' ----- DateRange
            Case FormMapRangeType.DateRange

                If objFormSet.blnLimitStartDateMap AndAlso objForm.dttDate < objFormSet.dttStartDateMap Then
                    objMarkerState.blnShowMarker = False
                    Return objMarkerState
                End If

                If objFormSet.blnLimitEndDateMap AndAlso objForm.dttDate > objFormSet.dttEndDateMap Then
                    objMarkerState.blnShowMarker = False
                    Return objMarkerState
                End If

        End Select

        ' ----- Check geographic position.
        If objForm.dblLatitude = 0.0 Or objForm.dblLongitude = 0.0 Then
            ' ---- A position is required to be shown.
            objMarkerState.blnShowMarker = False
            Return objMarkerState
        End If

        ' With filters disabled, every dated and positioned record shows in the default colour,
        ' and column selections are ignored.
        If Not objFormSet.blnEnableMapFilters Then
            objMarkerState.blnShowMarker = True
            objMarkerState.objPinColor = objFormSet.GetMarkerPin(objFormSet.strDefaultColor)
            Return objMarkerState
        End If

        ' ----- Skip if there are no selections that require it to be blocked.
        Dim blnHaveSelection As Boolean = False
        ' A selection exists when a multi-value column has a real value, a number column has a
        ' numeric value, or, with text filtering on, a text column has any value. Without a
        ' selection every record shows in the default colour.
        For Each objItem In objFormSet.dicColumns
            Dim objCol As FormColumn = objItem.Value

            ' ----- Override for multilevel selections
            If objCol.enmType = FormValueType.MultiValue And objCol.strSelectValue <> objFormData.strNoMatch _
                And objCol.strSelectValue <> "" Then
                blnHaveSelection = True
                Exit For
            End If

            ' ---- Number checking
            If objCol.enmType = FormValueType.Number Then
                If Not (objCol.strSelectValue <> objFormData.strNoMatch And objCol.strSelectValue <> "" _
                    And objCol.strSelectValue <> "-") Then Continue For
                If CheckNumeric(objCol.strSelectValue) Then
                    blnHaveSelection = True
                    Exit For
                End If
                Continue For
            End If

            ' ----- If we are filter text fields, check for it
            If objFormSet.blnFilterTextFields Then
                If objCol.strSelectValue <> objFormData.strNoMatch And objCol.strSelectValue <> "" Then
                    blnHaveSelection = True
                End If
            End If
        Next

        If Not blnHaveSelection Then
            objMarkerState.blnShowMarker = True
            objMarkerState.objPinColor = objFormSet.GetMarkerPin(objFormSet.strDefaultColor)
            Return objMarkerState
        End If

        ' ------ Set up for successive checks
        Dim blnOKSoFar As Boolean = objFormSet.blnShowAllPoints
        ' blnOKSoFar starts from blnShowAllPoints, so with that option on, non-matching records
        ' still show in the default colour; with it off, at least one column must match.
        Dim strNewColor As String = objFormSet.strDefaultColor
        Dim blnColorSet As Boolean = False
        objMarkerState.blnShowMarker = False
        Dim blnAllMatched As Boolean = True

        ' ----- Iterate through form columns
        For Each objReportItem In objForm.lstValues

            ' Only columns present in this record are checked, so a selected column the record
            ' lacks never counts against it, even with Must Match All.
            If objFormSet.dicColumns.ContainsKey(objReportItem.strLabel) Then

                Dim objCol As FormColumn = objFormSet.dicColumns(objReportItem.strLabel)

                If CheckFilterMatch(objCol, objReportItem) Then
                    blnOKSoFar = True

                    ' The first matching coloured column sets the colour, and a later match with a
                    ' different colour switches to the multi-colour. Example: Red then Red stays
                    ' Red, Red then Yellow becomes the multi-colour, and columns with the default
                    ' colour never change it.
                    If blnColorSet And strNewColor <> objCol.strColor _
                        And objCol.strColor <> objFormData.strNoSelectColor Then
                        strNewColor = objFormSet.strMultiColor
                    ElseIf objCol.strColor <> objFormData.strNoSelectColor Then
                        strNewColor = objCol.strColor
                        blnColorSet = True
                    End If

                Else
                    ' Only a column with a real selection that fails to match breaks the
                    ' all-matched rule; unfiltered columns do not.
                    If objCol.strSelectValue <> objFormData.strNoMatch _
                        And objCol.strSelectValue <> "" Then blnAllMatched = False
                End If

            End If

        Next

        ' ----- if we mush match all and we didn't
        If objFormSet.blnMustMatchAll And Not blnAllMatched Then blnOKSoFar = False

        ' Must Match All can veto a record even when other columns matched or Show All Points is
        ' on.
        If blnOKSoFar Then

            ' ----- Add it!
            objMarkerState.blnShowMarker = True
            objMarkerState.objPinColor = objFormSet.GetMarkerPin(strNewColor)

        Else
            ' ----- This reflects a filter mismatch if it gets here
            objMarkerState.blnShowMarker = False

        End If

        Return objMarkerState


    End Function

    ''' <summary>
    ''' Returns whether the single value passes its column's filter, or False when the set has no
    ''' column with that label.
    ''' </summary>
    Public Function CheckFormTrigger(objFormSet As FormSet, objValue As FormValue) As Boolean

        ' ----- This routine iterates through our objReportItem value and returns with "ShowMarker" in the mode
        ' ----- if there is a match condition and a marker should be shown for the form.

        If objFormSet.dicColumns.ContainsKey(objValue.strLabel) Then

            Dim objCol As FormColumn = objFormSet.dicColumns(objValue.strLabel)
            Return CheckFilterMatch(objCol, objValue)

        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Tests one value against its column's selection. Multi-value columns use "=" or "&lt;&gt;",
    ''' number columns compare numerically, and text columns test whether any comma-separated choice
    ''' occurs in the value, optionally inverted.
    ''' </summary>
    Public Function CheckFilterMatch(objCol As FormColumn, objValue As FormValue) As Boolean

        ' ----- This routine checks if the entry listed specified by the column is 
        ' ----- selected for display.

        ' ----- Is this a multivalue or a number?
        If objCol.enmType = FormValueType.MultiValue Then

            ' ----- Find out if there are no choices
            If objCol.strSelectValue = objFormData.strNoMatch Or objCol.strSelectValue = "" Then
                Return False
            End If

            ' ----- Iterate through our column choices.
            If (objCol.strSelectOperator = "=" And objCol.strSelectValue = objValue.strValue) _
                Or (objCol.strSelectOperator = "<>" And objCol.strSelectValue <> objValue.strValue) _
                                        Then

                ' Any operator other than "=" or "<>" never matches a multi-value column. The
                ' string comparison ignores case under Option Compare Text.
                Return True
            End If

        ElseIf objCol.enmType = FormValueType.Number Then

            ' Both sides must be numeric, otherwise the value does not match; an empty select
            ' value also means no match.
            Dim strSelectValue As String = objCol.strSelectValue.Trim
            Dim strReportValue As String = objValue.strValue.Trim

            ' ----- Skip if we have no selection
            If strSelectValue = objFormData.strNoMatch Or objCol.strSelectValue = "" _
                    Or Not CheckNumeric(strSelectValue) Or Not CheckNumeric(strReportValue) _
                    Then Return False

            ' A conversion failure is swallowed and treated as no match.
            Try
                ' --- Numeric selection
                Dim dblSelectValue As Double = ConvertStringToDouble(strSelectValue, "CheckFilterMatch SelectValue")
                Dim dblReportValue As Double = ConvertStringToDouble(strReportValue, "CheckFilterMatch ReportValue")

                Dim blnFound As Boolean = False
                Select Case objCol.strSelectOperator
                    Case "<" : If dblReportValue < dblSelectValue Then blnFound = True
                    Case "<=" : If dblReportValue <= dblSelectValue Then blnFound = True
                    Case "=" : If dblReportValue = dblSelectValue Then blnFound = True
                    Case "<>" : If dblReportValue <> dblSelectValue Then blnFound = True
                    Case ">=" : If dblReportValue >= dblSelectValue Then blnFound = True
                    Case ">" : If dblReportValue > dblSelectValue Then blnFound = True
                End Select

                If blnFound Then Return True

            Catch
            End Try

        Else

            ' Both sides are upper-cased because Contains is case-sensitive. Example: the
            ' selection "fire, flood" matches "Minor Flooding" because "MINOR FLOODING" contains
            ' "FLOOD".
            Dim strSelectValue As String = objCol.strSelectValue.Trim.ToUpper
            Dim strReportValue As String = objValue.strValue.Trim.ToUpper

            ' ----- Skip if we have no selection
            If strSelectValue = objFormData.strNoMatch Or objCol.strSelectValue = "" Then Return False

            ' Empty pieces from doubled or trailing commas are skipped, so they cannot match every
            ' value.
            Dim aryChoices() As String = strSelectValue.Split(","c)
            Dim blnIsMatch As Boolean = False

            For Each strChoice In aryChoices
                If strChoice.Trim <> "" Then
                    If strReportValue.Contains(strChoice.Trim) Then
                        blnIsMatch = True
                        Exit For
                    End If
                End If
            Next
            ' With the inverting operator a record matches only when none of the choices occurs in
            ' its value.
            If objCol.strSelectOperator = strNoMatchTextFilter Then blnIsMatch = Not blnIsMatch

            Return blnIsMatch

        End If

        Return False

    End Function
#End Region
#Region "Get form information for display"

    ''' <summary>
    ''' Returns the records to draw, newest first, after applying the optional date limit and, when
    ''' proximity checking is on, dropping records without a position. With proximity checking on,
    ''' an older report from the same sender that coincides with a newer one is dropped.
    ''' </summary>
    Public Function GetMappingRecords(objFormSet As FormSet, Optional blnLimitDate As Boolean = True, Optional blnCheckPosition As Boolean = True) As List(Of FormRecord)

        ' ----- This routine goes through one form data name checking if each form goes through,
        ' -----   removing those that are to be ignored.
        ' ----- Finally, we sort the data from later to older, so later records take show
        ' -----     precedence over coincident earlier records.
        ' ----- This routine is concerned with form location as marker point.
        ' -----    As such, we assume that the marker exists.  (We do not check
        ' -----       rgbFormPosition state.)

        Dim lstOutput As New List(Of FormRecord)

        ' ------ This has to be checked sync locked, since we may be writing to it
        '   in another thread.
        SyncLock objFormDataLock

            For Each objForm In objFormSet.lstRecords

                ' ----- See if we multiply skip it
                Dim blnAdd As Boolean = True

                ' ----- Check Date limit
                If blnLimitDate Then
                    Select Case objFormSet.enmDateLimit
                        Case FormMapRangeType.HoursOld
                            ' ----- We have no time limit, or the given point is on time.
                            If (DateTime.UtcNow - objForm.dttDate).TotalHours > objFormSet.intDisplayHours _
                                And objFormSet.intDisplayHours <> 0 Then

                                ' ----- Otherwise, it is too old to display
                                blnAdd = False
                            End If

                        Case FormMapRangeType.DateRange
                            ' ----- Show if range

                            If objFormSet.blnLimitStartDateMap AndAlso objForm.dttDate < objFormSet.dttStartDateMap Then
                                blnAdd = False
                            ElseIf objFormSet.blnLimitEndDateMap AndAlso objForm.dttDate > objFormSet.dttEndDateMap Then
                                blnAdd = False
                            End If

                    End Select
                End If

                ' ----- Check geographic position if appropriate
                If blnCheckPosition And blnCheckReportsProximity _
                    And (objForm.dblLatitude = 0.0 Or objForm.dblLongitude = 0.0) Then
                    ' Records without a position are removed only when proximity checking is on,
                    ' because only then does the cull below need positions.
                    blnAdd = False
                End If

                If blnAdd Then lstOutput.Add(objForm)
            Next

            ' Clearing blnNewRecords tells callers that the map now reflects every record added so
            ' far.
            objFormSet.blnNewRecords = False

        End SyncLock

        ' ----- Sort (most recent at top)
        lstOutput.Sort(Function(x, y) y.dttDate.CompareTo(x.dttDate))

        ' ----- Cull out previous reports
        Dim objLatLong1 As New LatitudeLongitude(True)
        Dim objLatLong2 As New LatitudeLongitude(True)
        Dim lstCoalesced As New List(Of FormRecord)
        ' Because the list is sorted newest first, the first report of each coinciding cluster
        ' kept here is the latest one for that sender.
        If blnCheckPosition And blnCheckReportsProximity Then

            For Each objForm In lstOutput

                objLatLong1.dblLatitude = objForm.dblLatitude
                objLatLong1.dblLongitude = objForm.dblLongitude

                Dim blnDuplicate As Boolean = False
                For Each objAlt In lstCoalesced
                    If objForm.strSender = objAlt.strSender Then
                        ' Only reports from the same sender are compared; the sender test ignores
                        ' case under Option Compare Text.
                        If CoincidentReport(objForm, objAlt) Then
                            blnDuplicate = True
                            Exit For
                        End If

                    End If
                Next
                If Not blnDuplicate Then lstCoalesced.Add(objForm)

            Next
        Else
            ' ---- Duplicates removing assumed complete
            lstCoalesced = lstOutput
        End If

        Return lstCoalesced

    End Function
    ''' <summary>
    ''' Decides whether two reports are effectively the same place. Offsets under 100 in both axes
    ''' count as coincident, offsets over 500 in either axis do not, and anything in between is
    ''' settled by the full range calculation.
    ''' </summary>
    Public Function CoincidentReport(objForm1 As FormRecord, objForm2 As FormRecord) As Boolean

        ' ----- This function returns True if the two station positions are deemed to be coincedent, meaning
        ' ----- that the latest of them should be shown, but not the earlier.
        '  ----- We use "ham latitude" ham longitude" markers based roughly on the latitude of the
        ' ----- first marker, which may be on coincidence a marker should be shown much closer together than
        ' ----- others if we are in the vacinity of the poles.

        Dim dibROUTINE_COINCIDENCE As Double = 100.0      ' 100 m will be treated as roughly the same.
        Dim dblBEST_ROUGH_COINCIDENCE As Double = 500.0   ' Let's screen out potentially distant pings

        ' ----- Latitude change for marker coalesence (100 m)
        Dim dblCos As Double = Math.Cos(0.008727 * Math.Abs(objForm1.dblLatitude +
                                                            objForm2.dblLatitude))

        ' Degree differences are scaled to the same units as the 100 and 500 limits. Example:
        ' 0.0005° of latitude gives about 55.6 and coincides, while 0.002° gives about 222 and
        ' goes to the full check.
        Dim dblLatDiff As Double = 111111.0 * Math.Abs(objForm1.dblLatitude - objForm2.dblLatitude)
        Dim dblLongDiff As Double = 111300.0 * dblCos * Math.Abs(objForm1.dblLongitude - objForm2.dblLongitude)

        ' ----- If both are close enough to be not entirely random, then good enough.
        If dblLatDiff < dibROUTINE_COINCIDENCE And dblLongDiff < dibROUTINE_COINCIDENCE Then
            Return True
        End If

        ' ----- If either is farther apart than the good enough line, then we will do a
        ' -----   thorough check.
        If dblLatDiff > dblBEST_ROUGH_COINCIDENCE Or dblLongDiff > dblBEST_ROUGH_COINCIDENCE Then
            Return False
        End If

        ' ----- Do a more thorough check.
        Dim llp1 As New LatitudeLongitude(True)
        Dim llp2 As New LatitudeLongitude(True)
        llp1.dblLatitude = objForm1.dblLatitude
        llp1.dblLongitude = objForm1.dblLongitude
        llp2.dblLatitude = objForm2.dblLatitude
        llp2.dblLongitude = objForm2.dblLongitude

        ' RangeAndBearing gives kilometres, so multiplying by 1000 compares metres with the
        ' 100-metre limit.
        Dim objNewBear As RangeBearing = RangeAndBearing(llp1, llp2)

        If 1000 * objNewBear.dblRange < dibROUTINE_COINCIDENCE Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Finds, for each sender, the earliest record inside the date range and stamps its message ID
    ''' on every record of that sender, including records outside the range. Senders with no record
    ''' in range keep their previous value.
    ''' </summary>
    Public Sub SetFirstMessageId(objFormSet As FormSet, dttStart As DateTime, dttEnd As DateTime)

        ' ----- This routine finds the oldest message ID for each station for a form
        ' ----- in the given time range.

        ' ----- First set up to find the first message in the valid date range during which
        ' ----- the station listed a position.
        Dim dicTemp As New Dictionary(Of String, FormRecord)
        SyncLock objFormDataLock

            ' ----- Find the earliest record within the range
            For Each objForm As FormRecord In objFormSet.lstRecords

                ' ----- See if we are in range
                If objForm.dttDate >= dttStart And objForm.dttDate <= dttEnd Then

                    If dicTemp.ContainsKey(objForm.strSender) Then
                        If objForm.dttDate < dicTemp(objForm.strSender).dttDate Then
                            ' ----- See if we should replace the record with an older equivalent
                            dicTemp(objForm.strSender) = objForm
                        End If
                    Else
                        ' ----- First record for this station found
                        dicTemp.Add(objForm.strSender, objForm)
                    End If

                End If

            Next

            ' ----- Now assign these values to the underlying messages.
            For Each objForm As FormRecord In objFormSet.lstRecords
                ' A sender present only outside the range is not in the dictionary and keeps
                ' whatever strFirstMessageId it already had.
                If dicTemp.ContainsKey(objForm.strSender) Then _
                    objForm.strFirstMessageId = dicTemp(objForm.strSender).strMessageId
            Next

        End SyncLock

    End Sub


#End Region
#Region "Export Data"

    ''' <summary>
    ''' True for labels that the CSV and KML writers output in fixed columns or recompute. These are
    ''' the standard labels (matched ignoring case), the What3Words and Sender labels, and any
    ''' stored "Range " value, since range is recomputed from the current position.
    ''' </summary>
    Public Function IsSkipField(strLabel As String) As Boolean

        ' ----- This function reports if the given label by "IsMapAction" calls  our "map columns" rather than the
        ' ----- test defined columns.

        For Each strCandidate In aryStandardFormColumns
            If strCandidate = strLabel Then Return True
        Next

        Select Case strLabel
            Case "What3Words", "Sender" : Return True
        End Select

        If strLabel.StartsWith("Range ") Then Return True

        Return False

    End Function

#End Region
#Region "Auto CSV Generation"

    ''' <summary>
    ''' Schedules a CSV rewrite five seconds out. The first call starts a background thread, and
    ''' later calls only push the due time back, so a burst of records produces one write.
    ''' </summary>
    Private Sub CheckAutoCSVGenerate(objFormSet As FormSet)


        ' ----- No need to set up an automatic thread if we should not.
        If blnProgramClosing OrElse Not objFormSet.blnAutoCSV OrElse objFormSet.strCSVFile = "" Then Return

        Dim blnStartHere As Boolean = False
        SyncLock objFormDataLock

            ' ----- We may need to break out of a loop if we are closing and not saving
            If blnProgramClosing Then Return

            ' ----- If there is not one already pending, mark it pending and change its date
            If objFormSet.dttAutoCSVPending = Nothing Then
                ' An empty pending time (DateTime.MinValue) means no thread is waiting; setting a
                ' time here marks one as started.
                objFormSet.dttAutoCSVPending = DateTime.UtcNow.AddSeconds(5)
                blnStartHere = True
            Else
                ' ----- Background thread already pending. Extend the write due time
                objFormSet.dttAutoCSVPending = DateTime.UtcNow.AddSeconds(5)
            End If

        End SyncLock

        If blnStartHere Then
            ' A background thread does not keep the process alive on exit.
            Dim thrKMLThread As New Threading.Thread(AddressOf CSVThread) With {
            .IsBackground = True
        }
            thrKMLThread.Start(objFormSet)
        End If

    End Sub
    ''' <summary>
    ''' This is a background thread meant to write a CSV file.
    ''' </summary>
    ''' <param name="objParam"></param>
    Private Sub CSVThread(objParam As Object)

        ' ----- This routine is called as a background thread after a short delay.
        ' ----- This delay allows for multiple form updates and one CSV write to the file!
        ' ----- The delay can be extended if needed.

        Dim objFormSet As FormSet = DirectCast(objParam, FormSet)
        ' Waits until the due time passes, then writes the CSV under the set's objFileSync.
        ' Example: records at 0 s and 3 s move the due time to 8 s, so there is one write at about
        ' 8 s. A closing program abandons the wait.
        If objFormSet Is Nothing Then Return

        With objFormSet

            If .strCSVFile = "" Then Return

            ' ----- Sleep until it is time for the CSV file to be written
            ' ----- We should break out if we are closing
            Do Until .dttAutoCSVPending <= DateTime.UtcNow OrElse blnProgramClosing
                ' The loop rereads the due time every 500 ms, so extensions made by
                ' CheckAutoCSVGenerate are picked up.
                Threading.Thread.Sleep(500)
            Loop

            ' ----- No need to write this out if we are closing and not saving.
            If blnProgramClosing Then

                ' ----- We know that no future files will be written
                SyncLock objFormDataLock
                    ' Clearing the marker on shutdown leaves no stale pending time behind.
                    .dttAutoCSVPending = Nothing
                    Return
                End SyncLock

            End If

            ' ----- Set up file save
            Dim strReply As String = ""
            Dim intNumRec As Integer = 0      ' File does not exist yet

            ' ----- Try to write the file
            SyncLock .objFileSync

                ' ----- It is time to write the file.
                ' ----- Also set up to break if we are closing and not saving.
                .dttAutoCSVPending = Nothing

                ' The marker was cleared just before writing, so a record that arrives during the
                ' write starts a new thread instead of being lost.
                If blnProgramClosing Then Return

                ' ----- Try up to five times
                For intAttempt As Integer = 1 To 5

                    ' ----- Try to write a file
                    strReply = GenerateCSVFile(objFormSet, intNumRec)

                    ' ----- If we were successful, then we take a break and return
                    If strReply = "" Then Return

                    ' ----- If not successful, then we give up on writing
                    If blnProgramClosing Then Return

                    ' Failed attempts are followed by waits of 2, 4, 6, 8 and 10 seconds, all
                    ' while holding objFileSync, so a KML write for the same set waits its turn.
                    Threading.Thread.Sleep(intAttempt * 2000)

                Next

            End SyncLock

            ' ----- If we arrive here, then we failed to write the file
            Exceptions("[CSVThread] Error creating csv file " & objFormSet.strCSVFile & " : " & strReply, True)

        End With

    End Sub

    ''' <summary>
    ''' Writes the header and one line per record within the CSV date range, optionally passed
    ''' through the map filters, and counts the records in intNumRec. Even with no records the file
    ''' is written with its header line.
    ''' </summary>
    Public Function GenerateCSVFile(objFormSet As FormSet, ByRef intNumRec As Integer) As String

        ' ----- This routine searches the known file for the form set specified by the filer set
        ' ----- object, and writes out the data matching other filter settings to a CSV file.
        ' ----- This routine may be exposed as the main interface controlled by FormCSV.
        ' ----- We return an empty string if we successfully create/update the file.
        ' ----- Notably, an empty file gets a header line.
        ' ----- We return an error string (a non-empty string) if the creation/update fails.

        ' ----- Start by resetting our record count
        intNumRec = 0
        If objFormSet.strCSVFile = "" Then Return "Missing CSV file specification for form " & objFormSet.strFormName

        ' ----- Make sure we have the columns set up
        objFormData.SetupColumns(objFormSet)

        ' ------ Set up the date range
        Dim dttStart As DateTime
        ' When blnUTCtime is set, the user's limits are converted with ToUniversalTime before
        ' being compared with each record's dttDate.
        If objFormSet.blnLimitStartDate Then
            dttStart = objFormSet.dttStartDate
            If objFormSet.blnUTCtime Then dttStart = dttStart.ToUniversalTime
        Else
            dttStart = DateTime.MinValue
        End If
        Dim dttEnd As DateTime
        If objFormSet.blnLimitEndDate Then
            dttEnd = objFormSet.dttEndDate
            If objFormSet.blnUTCtime Then dttEnd = dttEnd.ToUniversalTime
        Else
            dttEnd = DateTime.MaxValue
        End If
        ' First-report IDs are computed over the same range, so the "First Report ID" column
        ' refers only to records that can appear in the file.
        SetFirstMessageId(objFormSet, dttStart, dttEnd)

        ' ----- Set up our output
        Dim sbOutput As New StringBuilder

        ' ----- Write out to output file
        GenerateColumnHeaders(sbOutput, objFormSet)

        SyncLock objFormDataLock
            For Each objForm In objFormSet.lstRecords

                ' ----- Only process dates in the designated date range
                If objForm.dttDate >= dttStart And objForm.dttDate <= dttEnd Then

                    ' ------ Make sure we have a selected entry to process
                    If objFormSet.blnFilterCSV Then
                        If objFormData.CheckFormDataSelected(objForm, objFormSet).blnShowMarker Then
                            ' ----- We passed the filter test
                            GenerateCSVLine(sbOutput, objFormSet, objForm)
                            intNumRec += 1
                        End If
                    Else
                        GenerateCSVLine(sbOutput, objFormSet, objForm)
                        intNumRec += 1
                    End If

                End If
            Next
        End SyncLock

        ' ---- Write out the file
        Try
            ' WriteAllText replaces the previous file completely, so removed or filtered records
            ' disappear from it.
            File.WriteAllText(objFormSet.strCSVFile, sbOutput.ToString)
        Catch
            Return "Error generating CSV file " & objFormSet.strCSVFile _
                        & " for form " & objFormSet.strFormName _
                        & ": " & Err.Description
        End Try

        Return ""

    End Function
    ''' <summary>
    ''' The eleven fixed headers and the extra columns must stay in the same order and count as
    ''' GenerateCSVLine's fields; both walk dicColumns with the same IsSkipField test.
    ''' </summary>
    Private Sub GenerateColumnHeaders(sbOutput As StringBuilder, objFormSet As FormSet)

        ' ----- This routine writes the column headers for the spreadsheet

        Dim lstColumns As New List(Of String)

        lstColumns.Add("Message ID")
        lstColumns.Add("First Report ID")
        lstColumns.Add("Subject")
        lstColumns.Add("From")

        lstColumns.Add("Date-Time")
        lstColumns.Add("Latitude")
        lstColumns.Add("Longitude")
        lstColumns.Add("Location source")
        lstColumns.Add("MGRS")
        If blnDistanceMiles Then
            lstColumns.Add("Range (mi)")
        Else
            lstColumns.Add("Range (km)")
        End If
        lstColumns.Add("Bearing")

        ' ----- Go through the remainder of the columns
        For Each KVP In objFormSet.dicColumns
            Dim objFormColumn As FormColumn = KVP.Value

            ' ----- These fields have already been covered
            If objFormData.IsSkipField(objFormColumn.strName) Then Continue For

            ' Column names are quoted like values, so a name containing the delimiter does not
            ' shift the columns.
            lstColumns.Add(QuoteIfNeeded(objFormSet, objFormColumn.strName))

        Next


        ' ----- Write line to output file
        sbOutput.AppendLine(String.Join(objFormSet.strDelimChar, lstColumns.ToArray))

    End Sub

    ''' <summary>
    ''' Writes one record in header order. Zero coordinates become blanks, and range and bearing are
    ''' recomputed from the current station position, or left blank when there is no position. A
    ''' column the record lacks gets an empty cell.
    ''' </summary>
    Private Sub GenerateCSVLine(sbOutput As StringBuilder, objFormSet As FormSet, objForm As FormRecord)

        ' ----- This routine writes out a record that matches the selection set

        Dim lstOutput As New List(Of String)

        ' ----- Write out the standard fields
        lstOutput.Add(QuoteIfNeeded(objFormSet, objForm.strMessageId))
        lstOutput.Add(QuoteIfNeeded(objFormSet, objForm.strFirstMessageId))
        lstOutput.Add(QuoteIfNeeded(objFormSet, objForm.strSubject))
        lstOutput.Add(QuoteIfNeeded(objFormSet, objForm.strSender))
        lstOutput.Add(QuoteIfNeeded(objFormSet, FormatCSVDate(objFormSet.strDateFormat, objFormSet.blnUTCtime,
                            objForm.dttDate, True)))

        ' Coordinates use invariant-culture six-decimal text, for example 12.3456789 becomes
        ' "12.345679", so a delimiter that is a comma never collides with a decimal comma.
        If objForm.dblLatitude <> 0 Then
            lstOutput.Add(objForm.dblLatitude.ToString("F6", System.Globalization.CultureInfo.InvariantCulture))
        Else
            lstOutput.Add("")
        End If

        If objForm.dblLongitude <> 0 Then
            lstOutput.Add(objForm.dblLongitude.ToString("F6", System.Globalization.CultureInfo.InvariantCulture))
        Else
            lstOutput.Add("")
        End If

        lstOutput.Add(QuoteIfNeeded(objFormSet, objForm.strLocSource))

        lstOutput.Add(QuoteIfNeeded(objFormSet, objForm.strMGRS))

        If objForm.dblLatitude <> 0 And objForm.dblLongitude <> 0 Then
            ' Range gets one decimal, and the bearing is zero-padded to three digits, for example
            ' 7 becomes "007".
            Dim rbTemp As RangeBearing = FormRangeBearing(objForm)
            lstOutput.Add(rbTemp.dblRange.ToString("F1", System.Globalization.CultureInfo.InvariantCulture))
            lstOutput.Add(rbTemp.intBearing.ToString("000", System.Globalization.CultureInfo.InvariantCulture))
        Else
            lstOutput.Add("")
            lstOutput.Add("")
        End If

        ' ------ Set up the special columns dictionary for easy access
        Dim dicSpecial As New Dictionary(Of String, FormValue)
        ' When a label appears twice in a record, only its first value is used.
        For Each objItem In objForm.lstValues
            ' ----- We only add in non-standard columns.
            If Not objFormData.aryStandardFormColumns.Contains(objItem.strLabel) _
                AndAlso Not dicSpecial.ContainsKey(objItem.strLabel) Then
                dicSpecial.Add(objItem.strLabel, objItem)
            End If
        Next

        ' ----- Go through the remainder of the columns
        For Each KVP In objFormSet.dicColumns
            Dim objFormColumn As FormColumn = KVP.Value

            ' ----- These fields have already been covered
            If objFormData.IsSkipField(objFormColumn.strName) Then Continue For

            If dicSpecial.ContainsKey(objFormColumn.strName) Then
                Dim objValue As FormValue = dicSpecial(objFormColumn.strName)
                lstOutput.Add(QuoteIfNeeded(objFormSet, objValue.strValue))
            Else
                lstOutput.Add("")
            End If

        Next

        ' ----- Write line to output file
        sbOutput.AppendLine(String.Join(objFormSet.strDelimChar, lstOutput.ToArray))

    End Sub
#End Region
#Region "Auto KML Generation"

    ''' <summary>
    ''' Same scheduling as CheckAutoCSVGenerate but for the KML file, with its own pending time, so
    ''' the two outputs are delayed independently.
    ''' </summary>
    Private Sub CheckAutoKMLGenerate(objFormSet As FormSet)
        If blnProgramClosing Then Return

        If Not objFormSet.blnAutoKML OrElse objFormSet.strKMLFile = "" Then Return

        ' ----- Start a KML thread to generate KML if the writing has not been delayed
        Dim blnStartHere As Boolean = False
        SyncLock objFormDataLock

            ' ----- We may need to break out of a loop if we are closing and not saving
            If blnProgramClosing Then Return

            ' ----- If there is not one already pending, mark it pending and change its date
            If objFormSet.dttAutoKMLPending = Nothing Then
                objFormSet.dttAutoKMLPending = DateTime.UtcNow.AddSeconds(5)
                blnStartHere = True
            Else
                ' ----- Background thread already pending. Extend the write due time
                objFormSet.dttAutoKMLPending = DateTime.UtcNow.AddSeconds(5)
            End If

        End SyncLock

        If blnStartHere Then
            Dim thrKMLThread As New Threading.Thread(AddressOf KMLThread) With {
                .IsBackground = True
            }
            thrKMLThread.Start(objFormSet)
        End If


    End Sub
    ''' <summary>
    ''' This is a background thread meant to write a KML file.
    ''' </summary>
    ''' <param name="objParam"></param>
    Private Sub KMLThread(objParam As Object)

        ' ----- This routine is called as a background thread after a short delay.
        ' ----- This delay allows for multiple form updates and one KML write to the file!
        ' ----- The delay can be extended if needed.

        Dim objFormSet As FormSet = DirectCast(objParam, FormSet)
        ' Mirrors CSVThread: it waits for the KML due time, then writes under the same objFileSync
        ' with up to five attempts and growing pauses, and logs only after every attempt has
        ' failed.
        If objFormSet Is Nothing Then Return

        With objFormSet

            If .strKMLFile = "" Then Return

            ' ----- Sleep until it is time for the KML file to be written
            ' ----- We should break out if we are closing
            Do Until .dttAutoKMLPending <= DateTime.UtcNow OrElse blnProgramClosing
                Threading.Thread.Sleep(500)
            Loop

            ' ----- No need to write this out if we are closing and not saving.
            If blnProgramClosing Then

                ' ----- We know that no future files will be written
                SyncLock objFormDataLock
                    .dttAutoKMLPending = Nothing
                    Return
                End SyncLock

            End If

            ' ----- Set up file save
            Dim strReply As String = ""
            Dim intNumRec As Integer = 0      ' File does not exist yet

            ' ----- Try to write the file
            SyncLock .objFileSync

                ' ----- It is time to write the file.
                ' ----- Also set up to break if we are closing and not saving.
                .dttAutoKMLPending = Nothing

                If blnProgramClosing Then Return

                ' ----- Try up to five times
                For intAttempt As Integer = 1 To 5

                    ' ----- Try to write a file
                    strReply = GenerateKMLFile(objFormSet, intNumRec)

                    ' ----- If we were successful, then we take a break and return
                    If strReply = "" Then Return

                    ' ----- If not successful, then we give up on writing
                    If blnProgramClosing Then Return

                    Threading.Thread.Sleep(intAttempt * 2000)

                Next

            End SyncLock

            ' ----- If we arrive here, then we failed to write the file
            Exceptions("[KMLThread] Error creating kml file " & objFormSet.strKMLFile & " : " & strReply, True)

        End With

    End Sub
    ''' <summary>
    ''' Builds the KML in memory: a kml root, a Document with a Schema of field types, and one
    ''' Folder of Placemarks for the records in the KML date range, optionally filtered. It writes
    ''' the file only if the XML was built without error.
    ''' </summary>
    Public Function GenerateKMLFile(objFormSet As FormSet, ByRef intNumRec As Integer) As String

        ' ----- This routine searches the known file for the form set specified by the filer set
        ' -----   object, and writes out the data matching other filter settings to a KML file.
        ' ----- We return an empty string if we successfully create/update the file.
        ' ----- We return an error string (a non-empty string) if the creation/update fails.

        ' ----- Start by resetting our record count.
        intNumRec = 0
        If objFormSet.strKMLFile = "" Then Return "Missing KML file specification for form " & objFormSet.strFormName

        ' ----- Make sure we have the columns set up
        objFormData.SetupColumns(objFormSet)

        ' ------ Set up the date range
        Dim dttStart As DateTime
        If objFormSet.blnLimitStartDate Then
            dttStart = objFormSet.dttStartDate
            If objFormSet.blnUTCtime Then dttStart = dttStart.ToUniversalTime
        Else
            dttStart = DateTime.MinValue
        End If
        Dim dttEnd As DateTime
        If objFormSet.blnLimitEndDate Then
            dttEnd = objFormSet.dttEndDate
            If objFormSet.blnUTCtime Then dttEnd = dttEnd.ToUniversalTime
        Else
            dttEnd = DateTime.MaxValue
        End If

        Dim sbOutput As New StringBuilder

        Try
            ' The declaration is kept and CRLF line breaks with tab indentation are used. The
            ' declared encoding comes from KMLStringWriter.
            Dim objSettings As New XmlWriterSettings
            objSettings.Indent = True
            objSettings.IndentChars = vbTab
            objSettings.NewLineChars = vbCrLf
            objSettings.NewLineHandling = NewLineHandling.Replace
            objSettings.OmitXmlDeclaration = False

            Using objStringWriter As New KMLStringWriter(sbOutput)
                Using objKMLWriter As XmlWriter = XmlWriter.Create(objStringWriter, objSettings)
                    objKMLWriter.WriteStartDocument()
                    objKMLWriter.WriteStartElement("kml", strKMLNamespace)
                    objKMLWriter.WriteStartElement("Document", strKMLNamespace)
                    objKMLWriter.WriteAttributeString("id", "root_doc")
                    GenerateKMLSchema(objKMLWriter, objFormSet)
                    objKMLWriter.WriteStartElement("Folder", strKMLNamespace)
                    ' The folder name matches the schema name so viewers label the folder after
                    ' the form.
                    objKMLWriter.WriteElementString("name", strKMLNamespace, KMLSchemaName(objFormSet))

                    SyncLock objFormDataLock
                        For Each objForm In objFormSet.lstRecords

                            If objForm.dttDate >= dttStart And objForm.dttDate <= dttEnd Then
                                If objFormSet.blnFilterKML Then
                                    If objFormData.CheckFormDataSelected(objForm, objFormSet).blnShowMarker Then
                                        GenerateKMLEntry(objKMLWriter, objFormSet, objForm)
                                        intNumRec += 1
                                    End If
                                Else
                                    GenerateKMLEntry(objKMLWriter, objFormSet, objForm)
                                    intNumRec += 1
                                End If
                            End If
                        Next
                    End SyncLock

                    ' These three closings end the Folder, the Document and the kml root in that
                    ' order.
                    objKMLWriter.WriteEndElement()
                    objKMLWriter.WriteEndElement()
                    objKMLWriter.WriteEndElement()
                    objKMLWriter.WriteEndDocument()
                End Using
            End Using
        Catch ex As XmlException
            Return "Error generating KML data for form " & objFormSet.strFormName _
                        & ": " & ex.Message
        End Try

        Try
            File.WriteAllText(objFormSet.strKMLFile, sbOutput.ToString)
        Catch
            Return "Error generating KML file " & objFormSet.strKMLFile _
                        & " for form " & objFormSet.strFormName _
                        & ": " & Err.Description
        End Try

        Return ""

    End Function
    ''' <summary>
    ''' Writes one Placemark: a TimeStamp, ExtendedData rows that follow the schema's field order,
    ''' and a Point. Unlike the CSV writer, a record with no position still gets a Placemark at 0,0
    ''' and a computed range.
    ''' </summary>
    Private Sub GenerateKMLEntry(objKMLWriter As XmlWriter, objFormSet As FormSet, objForm As FormRecord)

        objKMLWriter.WriteStartElement("Placemark", strKMLNamespace)

        ' ----- This object contains the timestamp which is compatible with many formats
        objKMLWriter.WriteStartElement("TimeStamp", strKMLNamespace)
        objKMLWriter.WriteElementString("when", strKMLNamespace, KMLTimeStamp(objForm.dttDate))
        objKMLWriter.WriteEndElement()

        objKMLWriter.WriteStartElement("ExtendedData", strKMLNamespace)
        objKMLWriter.WriteStartElement("SchemaData", strKMLNamespace)
        ' The schemaUrl "#name" refers to the Schema id written by GenerateKMLSchema, which lets
        ' viewers type the fields.
        objKMLWriter.WriteAttributeString("schemaUrl", "#" & KMLSchemaName(objFormSet))

        ' ----- Stuff from the standard and remainder columns are set up in the schema as simple data entries.
        ' ----- This establishes the pushpin name
        WriteKMLSimpleData(objKMLWriter, "Message ID", objForm.strMessageId)
        WriteKMLSimpleData(objKMLWriter, "Subject", objForm.strSubject)
        WriteKMLSimpleData(objKMLWriter, "From", objForm.strSender)

        WriteKMLSimpleData(objKMLWriter, "Date-Time", KMLTimeStamp(objForm.dttDate))
        WriteKMLSimpleData(objKMLWriter, "Latitude", objForm.dblLatitude.ToString("F6", System.Globalization.CultureInfo.InvariantCulture))
        WriteKMLSimpleData(objKMLWriter, "Longitude", objForm.dblLongitude.ToString("F6", System.Globalization.CultureInfo.InvariantCulture))
        WriteKMLSimpleData(objKMLWriter, "Location source", objForm.strLocSource)
        WriteKMLSimpleData(objKMLWriter, "MGRS", objForm.strMGRS)

        ' ----- Get range and bearing for this
        Dim rbDistance As RangeBearing = FormRangeBearing(objForm)
        If blnDistanceMiles Then
            WriteKMLSimpleData(objKMLWriter, "Range (mi)", rbDistance.dblRange.ToString("F1", System.Globalization.CultureInfo.InvariantCulture))
        Else
            WriteKMLSimpleData(objKMLWriter, "Range (km)", rbDistance.dblRange.ToString("F1", System.Globalization.CultureInfo.InvariantCulture))
        End If
        WriteKMLSimpleData(objKMLWriter, "Bearing", rbDistance.intBearing.ToString("000", System.Globalization.CultureInfo.InvariantCulture))

        ' ------ Set up the special columns dictionary for easy access
        Dim dicSpecial As New Dictionary(Of String, FormValue)
        For Each objItem In objForm.lstValues
            ' ----- We only add in non-standard columns.
            If Not objFormData.aryStandardFormColumns.Contains(objItem.strLabel) _
                AndAlso Not dicSpecial.ContainsKey(objItem.strLabel) Then
                dicSpecial.Add(objItem.strLabel, objItem)
            End If
        Next

        ' ---- Finally, go through the other selected form columns
        For Each objKVP In objFormSet.dicColumns
            Dim objFormColumn As FormColumn = objKVP.Value

            ' ----- These fields have already been covered
            If objFormData.IsSkipField(objFormColumn.strName) Then Continue For

            If dicSpecial.ContainsKey(objFormColumn.strName) Then
                WriteKMLSimpleData(objKMLWriter, objFormColumn.strName,
                                   dicSpecial(objFormColumn.strName).strValue)
            Else
                WriteKMLSimpleData(objKMLWriter, objFormColumn.strName, "")
            End If
        Next

        objKMLWriter.WriteEndElement()
        objKMLWriter.WriteEndElement()

        objKMLWriter.WriteStartElement("Point", strKMLNamespace)
        ' KML lists longitude before latitude, with invariant-culture decimals and no altitude.
        objKMLWriter.WriteElementString("coordinates", strKMLNamespace, objForm.dblLongitude.ToString("F6", System.Globalization.CultureInfo.InvariantCulture) _
                                        & "," & objForm.dblLatitude.ToString("F6", System.Globalization.CultureInfo.InvariantCulture))
        objKMLWriter.WriteEndElement()

        objKMLWriter.WriteEndElement()

    End Sub

    ''' <summary>
    ''' Declares the fixed fields, then every extra column that IsSkipField lets through, in
    ''' dicColumns order. Number columns are floats and all other columns strings, matching the data
    ''' rows GenerateKMLEntry writes.
    ''' </summary>
    Private Sub GenerateKMLSchema(objKMLWriter As XmlWriter, objFormSet As FormSet)

        Dim strSchemaName As String = KMLSchemaName(objFormSet)

        objKMLWriter.WriteStartElement("Schema", strKMLNamespace)
        objKMLWriter.WriteAttributeString("name", strSchemaName)
        objKMLWriter.WriteAttributeString("id", strSchemaName)

        ' ----- We include a certain number of key kml standard fields.
        WriteKMLSimpleField(objKMLWriter, "Message ID", "string")
        WriteKMLSimpleField(objKMLWriter, "Subject", "string")
        WriteKMLSimpleField(objKMLWriter, "From", "string")
        WriteKMLSimpleField(objKMLWriter, "Date-Time", "string")
        WriteKMLSimpleField(objKMLWriter, "Latitude", "float")
        WriteKMLSimpleField(objKMLWriter, "Longitude", "float")
        WriteKMLSimpleField(objKMLWriter, "Location source", "string")
        WriteKMLSimpleField(objKMLWriter, "MGRS", "string")

        ' ----- This one is the range in our distance row
        If blnDistanceMiles Then
            WriteKMLSimpleField(objKMLWriter, "Range (mi)", "float")
        Else
            WriteKMLSimpleField(objKMLWriter, "Range (km)", "float")
        End If
        WriteKMLSimpleField(objKMLWriter, "Bearing", "int")

        ' ----- Then the remaining form columns
        For Each objKVP In objFormSet.dicColumns
            Dim objFormColumn As FormColumn = objKVP.Value

            ' ----- These fields have already been covered
            If objFormData.IsSkipField(objFormColumn.strName) Then Continue For

            Dim strFieldType As String = "string"
            If objFormColumn.enmType = FormValueType.Number Then strFieldType = "float"

            WriteKMLSimpleField(objKMLWriter, objFormColumn.strName, strFieldType)
        Next


        objKMLWriter.WriteEndElement()

    End Sub

    ''' <summary>
    ''' Both the name and the value pass through CleanKMLText, so characters that XML cannot carry
    ''' are dropped instead of making the writer fail.
    ''' </summary>
    Private Sub WriteKMLSimpleData(objKMLWriter As XmlWriter, strName As String, strValue As String)

        objKMLWriter.WriteStartElement("SimpleData", strKMLNamespace)
        objKMLWriter.WriteAttributeString("name", CleanKMLText(strName))
        objKMLWriter.WriteString(CleanKMLText(strValue))
        objKMLWriter.WriteEndElement()

    End Sub
    Private Sub WriteKMLSimpleField(objKMLWriter As XmlWriter, strName As String, strType As String)

        objKMLWriter.WriteStartElement("SimpleField", strKMLNamespace)
        objKMLWriter.WriteAttributeString("name", CleanKMLText(strName))
        objKMLWriter.WriteAttributeString("type", strType)
        objKMLWriter.WriteEndElement()

    End Sub

    ''' <summary>
    ''' Lower-cases the name, turns spaces into underscores and escapes characters that are invalid
    ''' in an XML name. Example: "Daily Plan" becomes "daily_plan". A missing name gives "form".
    ''' </summary>
    Private Function KMLSchemaName(objFormSet As FormSet) As String

        If objFormSet Is Nothing OrElse String.IsNullOrEmpty(objFormSet.strFormName) Then Return "form"

        Return System.Xml.XmlConvert.EncodeLocalName(objFormSet.strFormName.ToLowerInvariant.Replace(" ", "_"))

    End Function
    ''' <summary>
    ''' Keeps only characters allowed by XML 1.0: tab, LF, CR, U+0020–U+D7FF, U+E000–U+FFFD, and
    ''' properly paired surrogates. Lone surrogates and other control characters are dropped.
    ''' </summary>
    Private Function CleanKMLText(strInput As String) As String

        If String.IsNullOrEmpty(strInput) Then Return ""

        Dim sbOutput As New StringBuilder
        Dim intCurrent As Integer = 0
        While intCurrent < strInput.Length

            Dim chrCurrent As Char = strInput(intCurrent)
            ' An unpaired high surrogate falls through to the range test below, where it fails
            ' because it lies between U+D7FF and U+E000, so it is dropped.
            If Char.IsHighSurrogate(chrCurrent) Then
                If intCurrent + 1 < strInput.Length AndAlso Char.IsLowSurrogate(strInput(intCurrent + 1)) Then
                    sbOutput.Append(chrCurrent)
                    sbOutput.Append(strInput(intCurrent + 1))
                    intCurrent += 2
                    Continue While
                End If
            ElseIf Char.IsLowSurrogate(chrCurrent) Then
                intCurrent += 1
                Continue While
            End If

            Dim intCharCode As Integer = AscW(chrCurrent)
            If intCharCode = 9 OrElse intCharCode = 10 OrElse intCharCode = 13 _
                OrElse (intCharCode >= 32 AndAlso intCharCode <= &HD7FF) _
                OrElse (intCharCode >= &HE000 AndAlso intCharCode <= &HFFFD) Then sbOutput.Append(chrCurrent)
            intCurrent += 1
        End While

        Return sbOutput.ToString

    End Function
    ''' <summary>
    ''' T and Z are not format specifiers here, so they are copied literally between the date and
    ''' time parts.
    ''' </summary>
    Private Function KMLTimeStamp(dttTime As Date) As String

        Return dttTime.ToString("yyyy-MM-ddTHH:mm:ssZ", System.Globalization.CultureInfo.InvariantCulture)

    End Function
#End Region
#Region "Export File Generation"

    ''' <summary>
    ''' Writes the records in the export date range, optionally filtered, in the same pipe-delimited
    ''' layout as the stored data file that MergeFormRecords parses. A form with no stored data file
    ''' is refused before anything is written.
    ''' </summary>
    Public Function ExportData(objFormSet As FormSet, ByRef intNumRec As Integer) As String

        ' ----- This routine searches the known file for the form set specified by the filer set
        ' -----   object, and writes out the data matching other filter settings to an export file.
        ' ----- We return an empty string if we successfully create/update the file.
        ' ----- We return an error string (a non-empty string) if the creation/update fails.

        ' ----- Start by seeing if there is something to export.
        If Not File.Exists(strFormDataDirectory & objFormSet.strFormName _
                            & ".txt") Then Return "There is no stored data for this form"

        ' ----- Start by resetting our record count
        intNumRec = 0

        ' ----- Set up columns
        objFormData.SetupColumns(objFormSet)

        ' ------ Set up the date range
        Dim dttStart As DateTime
        ' The export has its own date limits, separate from the CSV and KML limits, with the same
        ' UTC conversion rule.
        If objFormSet.blnLimitStartDateExport Then
            dttStart = objFormSet.dttStartDateExport
            If objFormSet.blnUTCtime Then dttStart = dttStart.ToUniversalTime
        Else
            dttStart = DateTime.MinValue
        End If
        Dim dttEnd As DateTime
        If objFormSet.blnLimitEndDateExport Then
            dttEnd = objFormSet.dttEndDateExport
            If objFormSet.blnUTCtime Then dttEnd = dttEnd.ToUniversalTime
        Else
            dttEnd = DateTime.MaxValue
        End If

        SetFirstMessageId(objFormSet, dttStart, dttEnd)

        ' ----- Set up our output
        Dim sbOutput As New StringBuilder

        ' ----- Write out to output file
        SyncLock objFormDataLock
            For Each objForm In objFormSet.lstRecords

                ' ----- Only process dates in the designated date range
                If objForm.dttDate >= dttStart And objForm.dttDate <= dttEnd Then

                    ' ------ Make sure we have a selected entry to process
                    If objFormSet.blnFilterExport Then
                        ' MapFileName is forced to this set's name so the exported lines merge
                        ' back into the same form.
                        If objFormData.CheckFormDataSelected(objForm, objFormSet).blnShowMarker Then
                            ' ----- We passed the filter test
                            sbOutput.AppendLine(MakeFormDataFileRecord(objForm, objFormSet.strFormName))
                            intNumRec += 1
                        End If
                    Else
                        sbOutput.AppendLine(MakeFormDataFileRecord(objForm, objFormSet.strFormName))
                        intNumRec += 1
                    End If

                End If
            Next
        End SyncLock

        ' ---- Write out the file
        Try
            ' The export is written in one call, replacing any earlier export file.
            File.WriteAllText(objFormSet.strExportFile, sbOutput.ToString)
        Catch
            Return "Error generating export file " & objFormSet.strExportFile _
                        & " for form " & objFormSet.strFormName _
                        & ": " & Err.Description
        End Try

        Return ""

    End Function

#End Region
#Region "CSV/KML Utility"

    ''' <summary>
    ''' Range and bearing from the station's own position to the record, with the range converted to
    ''' miles when miles are selected.
    ''' </summary>
    Private Function FormRangeBearing(objForm As FormRecord) As RangeBearing

        Dim llpMe As LatitudeLongitude = GetOurPosition()
        Dim llpFormPos As New LatitudeLongitude(True)
        llpFormPos.dblLatitude = objForm.dblLatitude
        llpFormPos.dblLongitude = objForm.dblLongitude
        Dim objrbRangeBearing As RangeBearing = RangeAndBearing(llpMe, llpFormPos)

        If blnDistanceMiles Then objrbRangeBearing.dblRange *= dblKmToMiles

        Return objrbRangeBearing

    End Function

    ''' <summary>
    ''' Quotes a field only when it contains the delimiter, a double quote, CR or LF; Nothing
    ''' becomes an empty field.
    ''' </summary>
    Private Function QuoteIfNeeded(objFormSet As FormSet, strInput As String) As String


        If strInput Is Nothing Then
            Return ""
        ElseIf strInput.Contains(objFormSet.strDelimChar) Or strInput.Contains(ChrW(&H22)) _
                OrElse strInput.Contains(ChrW(&HD)) OrElse strInput.Contains(ChrW(&HA)) Then
            Return QuoteText(strInput)
        Else
            Return strInput
        End If

    End Function
    ''' <summary>
    ''' Doubles each embedded quote and wraps the result in quotes, so `say "hi", ok` becomes `"say
    ''' ""hi"", ok"`.
    ''' </summary>
    Private Function QuoteText(strInput As String) As String

        Dim strOutput As String = ""
        If strInput.Contains(ChrW(&H22)) Then
            For Each chrEntry In strInput
                If chrEntry = ChrW(&H22) Then strOutput &= ChrW(&H22)
                strOutput &= chrEntry
            Next
        Else
            strOutput = strInput
        End If

        Return ChrW(&H22) & strOutput & ChrW(&H22)

    End Function
    ''' <summary>
    ''' A StringWriter over the output builder using invariant culture, so numbers written through
    ''' it do not depend on the user's locale.
    ''' </summary>
    Private Class KMLStringWriter
        Inherits StringWriter

        Public Sub New(sbOutput As StringBuilder)
            MyBase.New(sbOutput, System.Globalization.CultureInfo.InvariantCulture)
        End Sub

        ''' <summary>
        ''' StringWriter normally reports UTF-16, which the XmlWriter would copy into the
        ''' declaration. Reporting UTF-8 without a byte-order mark makes the declaration match the
        ''' text that File.WriteAllText writes.
        ''' </summary>
        Public Overrides ReadOnly Property Encoding As Encoding
            Get
                Return New UTF8Encoding(False)
            End Get
        End Property
    End Class

#End Region

End Class
