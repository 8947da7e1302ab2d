Option Compare Text

Imports System.IO
Imports System.Text
Imports TortatraInterop

Public Class FormData
    ''' <summary>
    ''' Cache of loaded form sets keyed by form name. GetFormSet fills it and CloseAllFormSets
    ''' empties it. The default key comparer is case-sensitive, so "Damage" and "damage" would be
    ''' cached as two separate sets.
    ''' </summary>
    Private dicFormSet As Dictionary(Of String, FormSet) = New Dictionary(Of String, FormSet)

    ''' <summary>
    ''' Selection value meaning "no filter" for multivalue columns. CheckFilterMatch never matches
    ''' it, and CheckFormDataSelected does not count a column holding it as an active filter.
    ''' </summary>
    Public strNoMatch As String = "(Ignore)"
    ''' <summary>
    ''' Text-column operator that inverts the match in CheckFilterMatch, so a record is selected
    ''' when none of the comma-separated terms occur in its value. SetupFilterSelections maps the
    ''' stored INI code NOTSTAR to it.
    ''' </summary>
    Public strNoMatchTextFilter As String = "^*"
    ''' <summary>
    ''' Column color meaning the column does not color markers. A match on such a column still makes
    ''' the marker visible but leaves the pin at the form set's default color.
    ''' </summary>
    Public strNoSelectColor As String = "(default)"
    Public strMultiColor As String = "White"

    ''' <summary>
    ''' Form name and inquiry subject pairs of the kind ProcessNearestNeighbor takes. The subject is
    ''' matched against "INQUIRY: " plus this text.
    ''' </summary>
    Public strNearestNeighborForm As String = "Nearest Position Reports"
    Public strNearestNeighborSubject As String = "SELSALOR_NEARBY"
    Public str30DayPositionReportForm As String = "30 Day Position Reports"
    Public str30DayPositionReportSubject As String = "SELSALOR_MOBILES"
    ''' <summary>
    ''' Labels held in FormRecord's own fields. They are written first by MakeFormDataFileRecord and
    ''' stripped from lstValues before export. The Contains checks against this array are
    ''' case-sensitive, but IsSkipField compares with = and so ignores case.
    ''' </summary>
    Public aryStandardFormColumns() As String = {"MapFileName", "MessageId", "DateTime", "Latitude", "Longitude",
                                               "Location source", "MGRS", "Sender", "Subject"}

    ' Read data storage
    ' Storage is a list of files, one per form, each containing a list of fields, each with a name and value
    Public Function FormFileName(objFormSet As FormSet) As String
        ' FormDataPath returns "" when the name would lead outside the data directory;
        ' File.WriteAllText then throws on the empty path, and WriteFormData returns that failure
        ' as its error message.
        Return FormDataPath(objFormSet.strFormName + ".txt")
    End Function

    ' Build the path of a file in the form data directory, or "" if the name leads outside of it
    Private Function FormDataPath(strFileName As String) As String
        Try
            ' Appending a dummy file name and taking its directory yields the data directory as a
            ' full path. Any full path accepted below must start with this prefix.
            Dim strBase As String = Path.GetDirectoryName(Path.GetFullPath(Globals.strFormDataDirectory + "x"))
            ' The trailing separator keeps a sibling directory whose name merely begins with the
            ' same characters from passing the prefix test.
            If Not strBase.EndsWith(Path.DirectorySeparatorChar.ToString) Then
                strBase += Path.DirectorySeparatorChar
            End If
            Dim strFull As String = Path.GetFullPath(Globals.strFormDataDirectory + strFileName)
            ' GetFullPath resolves "..", so a form name such as "..\other" resolves outside the
            ' base, fails this test and falls through to "".
            If strFull.StartsWith(strBase, StringComparison.OrdinalIgnoreCase) Then
                ' The unresolved combination is returned rather than strFull, so callers see the
                ' path in the same form as the configured directory.
                Return Globals.strFormDataDirectory + strFileName
            End If
        Catch ex As Exception
        End Try
        ' Both an escaping name and any exception from the path calls end here. Callers treat ""
        ' as a path that does not exist.
        Return ""
    End Function

    ' Read form data from directory of stored form data
    Public Function ReadFormData(strFormName As String) As FormSet
        ' Builds a fresh FormSet from the stored file and never touches the cache; GetFormSet
        ' stores the result. When there is no file, the returned set has no records and no filters
        ' read.
        Dim objFormSet As FormSet = New FormSet
        objFormSet.strFormName = strFormName
        Dim strPath As String = FormDataPath(strFormName + ".txt")
        If File.Exists(strPath) = False Then
            Return objFormSet
        End If
        ' The set's INI file is opened before parsing, so settings are available even when reading
        ' the lines fails below.
        objFormSet.OpenIniFile()
        Dim aryFileLines As String()
        Try
            aryFileLines = File.ReadAllLines(strPath)
        Catch ex As Exception
            ' On a read failure the set comes back with no records, and this path also skips
            ' ReadFormFilters.
            Globals.Exceptions("[ReadFormData] Exception: " + Err.Description, True)
            Return objFormSet
        End Try
        ' Resetting and refilling happen under the shared lock, so scans in GetMappingRecords or
        ' the exporters never see a half-loaded list.
        SyncLock Globals.objFormDataLock
            objFormSet.ResetFormRecords()
            For Each strLine In aryFileLines
                ' Blank lines give Nothing and are skipped. A non-blank line whose fields all lack
                ' "=" still yields a record with empty values.
                Dim lstValues As List(Of FormValue) = ParseFileRecord(strLine)
                If lstValues Is Nothing Then
                    Continue For
                End If
                Dim objForm As FormRecord = New FormRecord
                objForm.lstValues = lstValues
                ' GetStandardParameters must run first: AddSenderAndRange reads the sender and
                ' coordinates it sets, and the range is only added when both coordinates are
                ' non-zero.
                GetStandardParameters(objForm, lstValues)
                AddSenderAndRange(objForm)
                objFormSet.AddFormRecord(objForm)
            Next strLine
            ' Both flags are set so the map redraws and SetupColumns rebuilds the columns on its
            ' next call.
            objFormSet.blnNewRecords = True
            objFormSet.blnNeedColUpdate = True
        End SyncLock
        ' Filters are read through the shared Globals.objFormData instance, and only when the data
        ' file existed.
        Globals.objFormData.ReadFormFilters(objFormSet)
        Return objFormSet
    End Function

    ' Save form data in a special form set for viewing a single message
    Public Function MakeFormSetForMessage(objMessage As Message) As FormSet
        ' The single-message set is neither cached in dicFormSet nor written to disk; it only
        ' wraps one map entry for display.
        Dim objFormSet As FormSet = New FormSet
        objFormSet.blnSingleMessage = True
        objFormSet.strFormName = "message " + objMessage.MessageId + " -- " + objMessage.Subject
        ' MakeMessageMapEntry returns Nothing when the message has no valid location, leaving the
        ' set empty but still named after the message.
        Dim objForm = Globals.objFormData.MakeMessageMapEntry(objMessage)
        If objForm IsNot Nothing Then
            objFormSet.AddFormRecord(objForm)
        End If
        Return objFormSet
    End Function

    ''' <summary>
    ''' Adds serialized record lines, in the format MakeFormDataFileRecord and ExportData write, to
    ''' the cached set of the form named in the first usable line. It returns a user-facing summary
    ''' rather than an error code.
    ''' </summary>
    Public Function MergeFormRecords(aryRecords() As String) As String
        Dim intAdded As Integer = 0
        Dim strResult As String = ""
        Dim objTargetSet As FormSet = Nothing
        SyncLock Globals.objFormDataLock
            For Each strRecord As String In aryRecords
                Dim lstValues As List(Of FormValue) = ParseFileRecord(strRecord)
                If lstValues Is Nothing Then
                    Continue For
                End If
                Dim objForm As FormRecord = New FormRecord
                objForm.lstValues = lstValues
                GetStandardParameters(objForm, lstValues)
                ' A line without MapFileName or a message id cannot be placed or checked for
                ' duplicates, so it is dropped.
                If objForm.strFormName = "" Or objForm.strMessageId = "" Then
                    Continue For
                End If
                ' The target set is fixed by the first usable record; later lines go into the same
                ' set whatever MapFileName they carry.
                If objTargetSet Is Nothing Then
                    objTargetSet = GetFormSet(objForm.strFormName)
                    objTargetSet.OpenIniFile()
                End If
                ' Only records that AddFormRecord accepts are counted, so a re-imported file
                ' reports 0 new records.
                If objTargetSet.AddFormRecord(objForm) Then
                    intAdded += 1
                    objTargetSet.blnNewRecords = True
                    objTargetSet.blnNeedColUpdate = True
                End If
            Next strRecord
            If objTargetSet IsNot Nothing Then
                ' The auto CSV and KML writes are scheduled only after the data file was saved
                ' without error.
                If WriteFormData(objTargetSet) = "" Then
                    CheckAutoCSVGenerate(objTargetSet)
                    CheckAutoKMLGenerate(objTargetSet)
                End If
                ' For example, three accepted lines for form "Damage" give "3 new records were
                ' added to the Damage form."
                strResult = intAdded.ToString + " new records were added to the " + objTargetSet.strFormName + " form."
            Else
                ' The leading "*" is part of the returned text and marks this as the failure
                ' message.
                strResult = "*No records were added.  The input file is empty or invalid."
            End If
        End SyncLock
        Return strResult
    End Function

    ''' <summary>
    ''' Copies the well-known labels from the value list into the record's typed fields. When a
    ''' label appears more than once, the last one wins.
    ''' </summary>
    Private Sub GetStandardParameters(objForm As FormRecord, lstValue As List(Of FormValue))
        For Each objOneItem In lstValue
            ' Under Option Compare Text this Select Case ignores case, so "latitude" and
            ' "LATITUDE" also land in the Latitude branch.
            Select Case objOneItem.strLabel
                Case "MapFileName"
                    objForm.strFormName = objOneItem.strValue
                Case "MessageId", "MessageID", "Message ID", "Message Id"
                    objForm.strMessageId = objOneItem.strValue
                Case "Subject"
                    objForm.strSubject = objOneItem.strValue
                Case "DateTime", "Date Time", "Report Date/Time", "Date/Time", "1a. Date/Time"
                    ' Several date labels used by different forms all feed dttDate; the parse is
                    ' done by the interop helper.
                    objForm.dttDate = Globals.objSELSALORInterop.ParseGeneralDate(objOneItem.strValue, Nothing)
                Case "Latitude"
                    ' Empty coordinates are skipped and leave the field at 0, which every other
                    ' method here treats as "no position".
                    If objOneItem.strValue <> "" Then
                        objForm.dblLatitude = Globals.ConvertStringToDouble(objOneItem.strValue,
                                                                          "GetStandardParameters Latitude")
                    End If
                Case "Longitude"
                    If objOneItem.strValue <> "" Then
                        objForm.dblLongitude = Globals.ConvertStringToDouble(objOneItem.strValue,
                                                                           "GetStandardParameters Longitude")
                    End If
                Case "Location source", "Location Source"
                    objForm.strLocSource = objOneItem.strValue
                Case "MGRS"
                    objForm.strMGRS = objOneItem.strValue
                Case "Sender"
                    ' Sender and Address go through CleanTrashCharacters before they are stored.
                    objForm.strSender = Globals.CleanTrashCharacters(objOneItem.strValue)
                Case "Address"
                    objForm.strAddress = Globals.CleanTrashCharacters(objOneItem.strValue)
            End Select
        Next objOneItem
        ' An MGRS value shorter than 13 characters is rebuilt from the coordinates, but only when
        ' both are non-zero; otherwise the short value stays.
        If objForm.strMGRS.Length < 13 Then
            If objForm.dblLatitude <> 0 And objForm.dblLongitude <> 0 Then
                objForm.strMGRS = Globals.objSELSALORInterop.LatitudeLongitudeToMGRS(objForm.dblLatitude, objForm.dblLongitude)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ensures a record has a Sender value and a range value, so both appear as columns for
    ''' filtering and export.
    ''' </summary>
    Private Sub AddSenderAndRange(objForm As FormRecord)
        Dim blnFoundSender As Boolean = False
        Dim blnFoundRange As Boolean = False
        For Each objOneItem In objForm.lstValues
            If objOneItem.strLabel = "Sender" Then
                blnFoundSender = True
            End If
            ' StartsWith is case-sensitive here, so "Range (km)" and "Range (mi)" both count,
            ' while "range (km)" would not.
            If objOneItem.strLabel.StartsWith("Range ") Then
                blnFoundRange = True
            End If
        Next

        If Not blnFoundSender Then
            Dim objSenderValue As FormValue = New FormValue
            objSenderValue.strLabel = "Sender"
            ' Sender is typed MultiValue so AnalyzeColumns collects the distinct senders as
            ' choices for a selection list.
            objSenderValue.enmType = FormValueType.MultiValue
            objSenderValue.strValue = objForm.strSender
            objForm.lstValues.Add(objSenderValue)
        End If

        If Not blnFoundRange Then
            ' MakeRangeValue returns Nothing when a coordinate is zero, so records without a
            ' position get no range field.
            Dim objRangeValue As FormValue = MakeRangeValue(objForm)
            If objRangeValue IsNot Nothing Then
                objForm.lstValues.Add(objRangeValue)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Turns the record's address into coordinates through the interop lookup. It returns Nothing
    ''' when there is no address, no internet connection, or no valid result.
    ''' </summary>
    Private Function GetLocationFromAddress(objForm As FormRecord) As Globals.LatitudeLongitude
        If objForm.strAddress <> "" Then
            If Globals.objSELSALORInterop.HaveInternetConnection("FormData.GetLocationFromAddress") Then
                Dim objLoc As TortatraInterop.Enumerations.LatitudeLongitude =
                    Globals.objSELSALORInterop.AddressToCoordinates(objForm.strAddress)
                If objLoc IsNot Nothing AndAlso objLoc.blnValid Then
                    ' The interop result is copied into a Globals.LatitudeLongitude tagged
                    ' AddressLookup, so SetFormLocation can tell this source from GPS or header
                    ' positions.
                    Dim objLatLon As Globals.LatitudeLongitude = New Globals.LatitudeLongitude(True) With {.dblLatitude = objLoc.dblLatitude,
                                                                                                           .dblLongitude = objLoc.dblLongitude,
                                                                                                           .enmLocSource = Globals.LocationSource.AddressLookup,
                                                                                                           .blnValid = True}
                    Return objLatLon
                End If
            End If
        End If
        Return Nothing
    End Function

    ' Write a FormSet to file
    Public Function WriteFormData(objFormSet As FormSet) As String
        ' First, serialize the fields into lines
        Dim sbOutput As StringBuilder = New StringBuilder
        ' Every record is serialized again, so the file always mirrors lstRecords in its current
        ' order; each line uses the same format ParseFileRecord reads back.
        For Each objForm In objFormSet.lstRecords
            sbOutput.AppendLine(MakeFormDataFileRecord(objForm))
        Next objForm
        ' Open the file
        Dim strPath As String = FormFileName(objFormSet)
        Try
            ' The file is overwritten whole rather than appended. A failure leaves the previous
            ' contents, and the returned text names the path.
            File.WriteAllText(strPath, sbOutput.ToString)
        Catch ex As Exception
            Return "Error creating form data file " + strPath + " -- " + Err.Description
        End Try
        Return ""
    End Function

    ' Is this a filter name?
    Public Function IsFilterName(strFilterName As String) As Boolean
        ' Under Option Compare Text "(NONE)" is also rejected. Anything else, including a name of
        ' only spaces, counts as a filter name.
        If strFilterName = "" Or strFilterName = "(none)" Then
            Return False
        End If
        Return True
    End Function


    ' Store as a new filter
    Public Function StoreFilterSet(objFormSet As FormSet, strFilterName As String) As String
        ' Storing under a non-name is a silent no-op that reports success with "".
        If IsFilterName(strFilterName) = False Then
            Return ""
        End If
        ' Convert to a new filter set
        Dim objFilterSet As FilterSet = New FilterSet
        objFilterSet.strFilterName = strFilterName
        objFilterSet.strDefaultColor = objFormSet.strDefaultColor
        objFilterSet.strMultiColor = objFormSet.strMultiColor
        objFilterSet.strHomeColor = objFormSet.strHomeColor
        objFilterSet.blnShowAllPoints = objFormSet.blnShowAllPoints
        objFilterSet.blnFilterTextFields = objFormSet.blnFilterTextFields
        objFilterSet.blnMustMatchAll = objFormSet.blnMustMatchAll
        objFilterSet.enmDateLimit = objFormSet.enmDateLimit
        objFilterSet.intDisplayHours = objFormSet.intDisplayHours
        objFilterSet.blnLimitStartDateMap = objFormSet.blnLimitStartDateMap
        objFilterSet.blnLimitEndDateMap = objFormSet.blnLimitEndDateMap
        objFilterSet.dttStartDateMap = objFormSet.dttStartDateMap
        objFilterSet.dttEndDateMap = objFormSet.dttEndDateMap
        ' Snapshots every column's operator, value and color. dicColumns must already be built,
        ' for example by SetupColumns, or this loop fails.
        For Each objCol In objFormSet.dicColumns
            Dim objFormColumn As FormColumn = objCol.Value
            Dim objFilterColumn As FilterItem = New FilterItem
            objFilterColumn.strColumnName = objFormColumn.strName
            objFilterColumn.strSelectOperator = objFormColumn.strSelectOperator
            objFilterColumn.strSelectValue = objFormColumn.strSelectValue
            objFilterColumn.strColor = objFormColumn.strColor
            objFilterSet.lstFilterItems.Add(objFilterColumn)
        Next objCol
        ' Either add or replace a form set in the list
        If objFormSet.lstFilterSet IsNot Nothing AndAlso objFormSet.lstFilterSet.Count > 0 Then
            Dim lstNew As New List(Of FilterSet)
            Dim blnAdded As Boolean = False
            For Each objSet In objFormSet.lstFilterSet
                If objSet.strFilterName.ToUpper = objFilterSet.strFilterName.ToUpper Then
                    lstNew.Add(objFilterSet)
                    blnAdded = True
                Else
                    lstNew.Add(objSet)
                End If
            Next objSet
            If Not blnAdded Then
                lstNew.Add(objFilterSet)
            End If
            objFormSet.lstFilterSet = lstNew
        Else
            objFormSet.lstFilterSet = New List(Of FilterSet)
            objFormSet.lstFilterSet.Add(objFilterSet)
        End If
        ' The result is the WriteFilterFile message: "" on success or the error text.
        Return WriteFilterFile(objFormSet)
    End Function

    ' Write a set of filters into a formdataname_filters.json file
    ' Return "" if ok, error message if not
    Private Function WriteFilterFile(objFormSet As FormSet) As String
        ' The companion file is named after the form with a "_Filters.json" suffix, the same name
        ' ReadFormFilters opens.
        Dim strPath As String = FormDataPath(objFormSet.strFormName + "_Filters.json")
        ' With no filters the file is deleted first, and a failure to delete returns "" at once.
        If objFormSet.lstFilterSet.Count = 0 Then
            Try
                File.Delete(strPath)
            Catch ex As Exception
                Return ""
            End Try
        End If
        Dim sbFilter As StringBuilder = New StringBuilder
        For Each objSet In objFormSet.lstFilterSet
            ' Each FilterSet takes exactly one line, which is what lets ReadFormFilters parse the
            ' file line by line.
            Dim strLine As String = JsonSerializer(Of FilterSet).Serialize(objSet)
            sbFilter.AppendLine(strLine)
        Next objSet
        ' Open the file
        Try
            File.WriteAllText(strPath, sbFilter.ToString)
        Catch ex As Exception
            Return "Error writing filters to " + strPath + " -- " + Err.Description
        End Try
        Return ""
    End Function

    ' Read form filters from directory of stored form filters
    Public Sub ReadFormFilters(objFormSet As FormSet)
        ' The list is always replaced, so a failed or missing read leaves an empty list rather
        ' than stale filters.
        objFormSet.lstFilterSet = New List(Of FilterSet)
        Dim strPath As String = FormDataPath(objFormSet.strFormName + "_Filters.json")
        Dim aryFileLines As String()
        Try
            aryFileLines = File.ReadAllLines(strPath)
        Catch ex As Exception
            ' A missing or unreadable file simply means the form has no saved filters.
            Return
        End Try
        For Each strLine In aryFileLines
            Try
                ' A line that fails to deserialize is skipped on its own, so one bad line does not
                ' lose the others.
                Dim objSet As FilterSet = JsonSerializer(Of FilterSet).DeSerialize(strLine)
                objFormSet.lstFilterSet.Add(objSet)
            Catch ex As Exception
                Dim strErr As String = Err.Description
                Continue For
            End Try
        Next strLine
    End Sub

    ' Remove a filter set
    Public Sub RemoveFilterSet(objFormSet As FormSet, strFilterName As String)
        ' Removal is by name with <>, which ignores case under Option Compare Text; every entry
        ' with a matching name goes.
        Dim lstKeep As List(Of FilterSet) = New List(Of FilterSet)
        For Each objSet In objFormSet.lstFilterSet
            If objSet.strFilterName <> strFilterName Then
                lstKeep.Add(objSet)
            End If
        Next objSet
        objFormSet.lstFilterSet = lstKeep
        ' Clearing the current filter name keeps SetupFilterSelections from trying to reapply a
        ' filter that no longer exists.
        If objFormSet.strCurrentFilter = strFilterName Then
            objFormSet.strCurrentFilter = ""
        End If
        WriteFilterFile(objFormSet)
    End Sub

    ' Delete all data for a form
    Public Function DeleteFormData(objFormSet As FormSet) As String
        SyncLock Globals.objFormDataLock
            ' Emptying the records and dropping dicColumns makes the next SetupColumns call
            ' rebuild the columns from scratch.
            objFormSet.ResetFormRecords()
            objFormSet.dicColumns = Nothing
            ' The function name serves as its return variable, so the WriteFormData result ("" or
            ' an error) is what the caller gets.
            DeleteFormData = WriteFormData(objFormSet)
            If DeleteFormData = "" Then
                CheckAutoCSVGenerate(objFormSet)
                CheckAutoKMLGenerate(objFormSet)
            End If
            ' The flags are set even when the write failed, so the display reflects the emptied
            ' in-memory set.
            objFormSet.blnNewRecords = True
            objFormSet.blnNeedColUpdate = True
        End SyncLock
    End Function

    ' Write a new form data record
    Private Sub AddNewFormRecord(objForm As FormRecord)
        ' Appends one record to the form's file without loading or caching the set. The lock
        ' covers the existence check and the write together, so two writers cannot both create the
        ' file.
        Dim strLine As String = MakeFormDataFileRecord(objForm)
        Dim strPath As String = FormDataPath(objForm.strFormName + ".txt")
        SyncLock Globals.objFormDataLock
            If File.Exists(strPath) Then
                Try
                    ' The newline goes before the record, so a file created below with a bare
                    ' first line still gets one record per line.
                    File.AppendAllText(strPath, vbNewLine + strLine)
                    Return
                Catch ex As Exception
                    Globals.FormDataDebug("Error creating form data file " + strPath + " -- " + Err.Description)
                    Globals.EventsLog("*** Error creating form data file " + strPath + " -- " + Err.Description, True)
                End Try
            Else
                Try
                    ' A new file starts with the record and no trailing newline; the next append
                    ' supplies the separator.
                    File.WriteAllText(strPath, strLine)
                    Return
                Catch ex As Exception
                    Globals.FormDataDebug("Error creating form data file " + strPath + " -- " + Err.Description)
                    Globals.EventsLog("*** Error creating form data file " + strPath + " -- " + Err.Description, True)
                End Try
            End If
        End SyncLock
    End Sub

    ' Serialize a FromRecord into a File record format
    Private Function MakeFormDataFileRecord(objForm As FormRecord) As String
        Dim sbRec As StringBuilder = New StringBuilder
        ' Fields are joined by "|" as Label:Type=Value, with T for text, M for multivalue and N
        ' for number. The standard fields always come first, in a fixed order.
        sbRec.Append("MapFileName:T=" + objForm.strFormName)
        sbRec.Append("|MessageId:T=" + objForm.strMessageId)
        sbRec.Append("|Subject:T=" + objForm.strSubject)
        ' The date goes through FormatNetworkDate so it can be parsed back by ParseGeneralDate in
        ' GetStandardParameters.
        sbRec.Append("|DateTime:T=" + Globals.FormatNetworkDate(objForm.dttDate))
        sbRec.Append("|Sender:M=" + objForm.strSender)
        sbRec.Append("|Latitude:T=" + objForm.dblLatitude.ToString)
        sbRec.Append("|Longitude:T=" + objForm.dblLongitude.ToString)
        sbRec.Append("|MGRS:T=" + objForm.strMGRS)
        ' The location source is written as its own multivalue field with the fixed choice list,
        ' but only when the record does not already carry a location-source value.
        If objForm.strLocSource <> "" Then
            If Not HaveLocationSource(objForm) Then
                sbRec.Append("|Location source:M:Form entry,GPS,User specified,Grid square,Address lookup=" +
                             objForm.strLocSource)
            End If
        End If
        For Each objOneItem In objForm.lstValues
            ' Standard labels were written above. The case-sensitive Contains means a variant such
            ' as "Location Source" is still written from the value list.
            If aryStandardFormColumns.Contains(objOneItem.strLabel) Then
                Continue For
            End If
            sbRec.Append("|" + objOneItem.strLabel)
            If objOneItem.enmType = FormValueType.MultiValue Then
                ' Choices are written between the type and "=", for example "Were you
                ' asleep:M:no,slept,woke=woke", which ParseFormValue splits back into label, type,
                ' choices and value.
                If objOneItem.lstChoices.Count > 0 Then
                    sbRec.Append(":M:")
                    Dim blnFirst As Boolean = True
                    For Each strChoice In objOneItem.lstChoices
                        If Not blnFirst Then sbRec.Append(",")
                        blnFirst = False
                        sbRec.Append(strChoice.Trim)
                    Next strChoice
                    sbRec.Append("=")
                Else
                    sbRec.Append(":M=")
                End If
            ElseIf objOneItem.enmType = FormValueType.Number Then
                sbRec.Append(":N=")
            Else
                sbRec.Append(":T=")
            End If
            ' "|" inside a value would split the field when read back, so it becomes a space.
            sbRec.Append(objOneItem.strValue.Replace("|"c, " "))
        Next objOneItem
        Return sbRec.ToString
    End Function

    ''' <summary>
    ''' Labels are lowercased before comparing, and three spellings count as a location source.
    ''' </summary>
    Private Function HaveLocationSource(objForm As FormRecord) As Boolean
        For Each objOneItem In objForm.lstValues
            Dim strLabel As String = objOneItem.strLabel.ToLower
            If strLabel = "location source" Or strLabel = "source of coordinates" Or strLabel = "location_source" Then
                Return True
            End If
        Next objOneItem
        Return False
    End Function


    ' Get the form set for a form, or create one
    Public Function GetFormSet(strFormName As String) As FormSet
        ' Returns the cached set when present. Otherwise it reads the set from disk, caches it,
        ' and opens its INI file.
        Dim objFormSet As FormSet
        If dicFormSet.ContainsKey(strFormName) Then
            objFormSet = dicFormSet(strFormName)
            ' blnForceDataRead makes a cached set be read again; the flag is cleared on the old
            ' object before the new one replaces it.
            If Not objFormSet.blnForceDataRead Then
                Return objFormSet
            End If
            objFormSet.blnForceDataRead = False
        End If
        ' A reread yields a new FormSet object, so code still holding the old reference does not
        ' see the reloaded records.
        objFormSet = ReadFormData(strFormName)
        If dicFormSet.ContainsKey(strFormName) Then
            dicFormSet(strFormName) = objFormSet
        Else
            dicFormSet.Add(strFormName, objFormSet)
        End If
        objFormSet.OpenIniFile()
        Return objFormSet
    End Function

    ' Close all the foem sets
    Public Sub CloseAllFormSets()
        ' Each set's Close runs before the cache is replaced, so the next GetFormSet call reads
        ' from disk again.
        For Each objSet As KeyValuePair(Of String, FormSet) In dicFormSet
            objSet.Value.Close()
        Next objSet
        dicFormSet = New Dictionary(Of String, FormSet)
    End Sub

    ' Parse a line out of the form file (or an incoming form networking message) into a list of FormValues
    Private Function ParseFileRecord(strRec As String) As List(Of FormValue)
        ' A blank or whitespace-only line gives Nothing, which callers use to skip it.
        If strRec.Trim = "" Then
            Return Nothing
        End If
        Dim lstValues As List(Of FormValue) = New List(Of FormValue)
        ' Fields are split on "|" only. Those without an "=" after their first character are
        ' dropped by ParseFormValue.
        Dim aryFields As String() = strRec.Split("|"c)
        For Each strField In aryFields
            Dim objValue As FormValue = ParseFormValue(strField)
            If objValue IsNot Nothing Then
                lstValues.Add(objValue)
            End If
        Next strField
        Return lstValues
    End Function


    ' Parse FormData section of incoming message (after the body)
    ' Return True if we added data for a new message, false if it is a duplicate or there is an error 
    Public Function ParseFormDataFile(objMessage As Message, strData As String) As Boolean
        ' Handles a message's form-data section. It stores the parsed record in its own form and a
        ' location-only copy in the "Messages" form.
        Dim strMessageId As String = objMessage.MessageId
        Globals.FormDataDebug("---  Checking FormData.txt file for message " + strMessageId + " for form data  ---")
        Dim objForm As FormRecord = ProcessFormDataSection(objMessage, strData)
        If objForm Is Nothing Then
            Return False
        End If
        ' Only this add decides the return value; the second add to "Messages" below is not
        ' reflected in it.
        Dim blnResult As Boolean = AddIncomingFormDataRecord(objForm)
        ' Also add a simplified message record to the map
        Dim objMessageGoogleMap As FormRecord = New FormRecord
        objMessageGoogleMap.dblLatitude = objForm.dblLatitude
        objMessageGoogleMap.dblLongitude = objForm.dblLongitude
        objMessageGoogleMap.strLocSource = objForm.strLocSource
        objMessageGoogleMap.strFormName = "Messages"
        objMessageGoogleMap.strMessageId = objForm.strMessageId
        objMessageGoogleMap.strFirstMessageId = objForm.strFirstMessageId
        objMessageGoogleMap.strSender = objForm.strSender
        objMessageGoogleMap.strSubject = objForm.strSubject
        objMessageGoogleMap.dttDate = objForm.dttDate
        objMessageGoogleMap.strMGRS = objForm.strMGRS
        AddSenderAndRange(objMessageGoogleMap)
        ' The message's location is filled from the form coordinates only when the message has
        ' none yet.
        If objMessage.Location = "" Then
            objMessage.Location = FormatLocation(objForm.dblLatitude, objForm.dblLongitude)
        End If
        ' The "Associated Form" value ties the Messages entry back to the form it came from;
        ' GetAssociatedForm reads it back.
        Dim objFormName As FormValue = New FormValue
        objFormName.strLabel = "Associated Form"
        objFormName.enmType = FormValueType.MultiValue
        objFormName.strValue = objForm.strFormName
        objMessageGoogleMap.lstValues.Add(objFormName)
        AddIncomingFormDataRecord(objMessageGoogleMap)
        Return blnResult
    End Function

    Private Function FormatLocation(dblLatitude As Double, dblLongitude As Double) As String
        Dim strNS As String = "N"
        ' Negative values flip sign and take the S or W letter, so the numbers are formatted as
        ' magnitudes.
        If dblLatitude < 0 Then
            dblLatitude = -dblLatitude
            strNS = "S"
        End If
        Dim strEW = "E"
        If dblLongitude < 0 Then
            strEW = "W"
            dblLongitude = -dblLongitude
        End If
        Return Globals.ConvertDoubleToString(dblLatitude, "0.000000") + strNS +
               ", " + Globals.ConvertDoubleToString(dblLongitude, "0.000000" + strEW)
    End Function

    ' For a message with no form, generate a form record for its location (if any)
    ' Update the message location if it is not already set
    Public Function MakeMessageMapEntry(objMessage As Message) As FormRecord
        ' Builds a "Messages" map entry from the message's location header. It returns Nothing
        ' when no valid location can be parsed.
        Dim objLatLon As Globals.LatitudeLongitude = Globals.ParseHeaderLocation(objMessage, True)
        If objLatLon Is Nothing OrElse Not objLatLon.blnValid Then
            Return Nothing
        End If
        Dim objForm As FormRecord = New FormRecord
        objForm.dblLatitude = objLatLon.dblLatitude
        objForm.dblLongitude = objLatLon.dblLongitude
        objForm.strLocSource = Globals.LocSourceToString(objLatLon.enmLocSource)
        objForm.strFormName = "Messages"
        objForm.strMessageId = objMessage.MessageId
        ' An empty first message id is later filled by SetFirstMessageId before CSV output or
        ' export.
        objForm.strFirstMessageId = ""
        objForm.strSender = objMessage.Sender
        objForm.strSubject = objMessage.Subject
        objForm.dttDate = objMessage.MessageDate
        ' MGRS is computed from the header coordinates, which the blnValid check above guarantees
        ' are present.
        objForm.strMGRS = Globals.objSELSALORInterop.LatitudeLongitudeToMGRS(objForm.dblLatitude, objForm.dblLongitude)
        AddSenderAndRange(objForm)
        ' The associated-form name is looked up from attachment names; it is added only when one
        ' is found.
        Dim strFormName As String = FindAssociatedForm(objMessage)
        If strFormName <> "" Then
            Dim objFormName As FormValue = New FormValue
            objFormName.strLabel = "Associated Form"
            objFormName.enmType = FormValueType.MultiValue
            objFormName.strValue = strFormName
            objForm.lstValues.Add(objFormName)
        End If
        Return objForm
    End Function

    ' If a message has a form (other than the tortatra_express form), return its name
    Private Function FindAssociatedForm(objMessage As Message) As String
        ' Only attachments whose lowercased, trimmed name starts with the express form prefix are
        ' considered, and the first one that yields a name wins.
        For Each objAttach In objMessage.Attachments
            Dim strFileName As String = objAttach.FileName.Trim.ToLower
            If strFileName.StartsWith("solritra_express_form_") Then
                ' The suffixes are tried from most to least specific. IndexOf returns -1 when a
                ' suffix is absent, and 0 is treated the same way, so the next suffix is tried.
                Dim intIndexLen As Integer = strFileName.IndexOf("_initial_viewer.xml")
                If intIndexLen <= 0 Then
                    intIndexLen = strFileName.IndexOf("_viewer.xml")
                End If
                If intIndexLen <= 0 Then
                    intIndexLen = strFileName.IndexOf("viewer.xml")
                End If
                If intIndexLen <= 0 Then
                    intIndexLen = strFileName.IndexOf(".xml")
                End If
                ' 17 is the length of "solritra_express_form_". The index must lie beyond it so the
                ' name is not empty. For example, "SOLRITRA_Express_Form_Damage_Report_viewer.xml"
                ' finds "_viewer.xml" at 30 and takes 13 characters, giving "Damage Report".
                If intIndexLen > 17 Then
                    Dim intLen As Integer = intIndexLen - 17
                    ' The name is cut from the original attachment name, so its letter case is
                    ' kept, and underscores become spaces.
                    Return objAttach.FileName.Substring(17, intLen).Replace("_"c, " "c).Trim
                End If
            End If
        Next objAttach
        Return ""
    End Function

    ' Get the associated form in a FormRecord
    Public Function GetAssociatedForm(objForm As FormRecord) As String
        ' Under Option Compare Text the label match ignores case. The first matching value is
        ' returned, or "" when there is none.
        For Each objOneValue In objForm.lstValues
            If objOneValue.strLabel = "Associated Form" Then
                Return objOneValue.strValue
            End If
        Next objOneValue
        Return ""
    End Function


    ' Add an incoming form data record -- return True if the record is new, and it is added, False if it is a duplicate or if there is an error
    Public Function AddIncomingFormDataRecord(objForm As FormRecord) As Boolean
        ' Adds a record to its form's cached set and saves the whole set. It returns True only
        ' when the record was new and the file was written.
        Dim blnResult As Boolean = True
        ' The set is fetched, and read from disk if needed, before the lock is taken; the add,
        ' flag updates and write happen under it.
        Dim objFormSet As FormSet = GetFormSet(objForm.strFormName)
        SyncLock Globals.objFormDataLock
            ' AddFormRecord reports duplicates by returning False; these are logged and leave the
            ' file untouched.
            If objFormSet.AddFormRecord(objForm) Then
                objFormSet.blnNewRecords = True
                objFormSet.blnNeedColUpdate = True
                Globals.EventsLog("*** Added new data from message " + objForm.strMessageId + " to data for form " +
                                  objFormSet.strFormName, True)
                Globals.FormDataDebug("Added new data from message " + objForm.strMessageId + " to data for form " +
                                      objFormSet.strFormName)
                ' A write failure still leaves the record in memory but returns False, and the
                ' auto CSV/KML regeneration is not scheduled.
                If WriteFormData(objFormSet) = "" Then
                    CheckAutoCSVGenerate(objFormSet)
                    CheckAutoKMLGenerate(objFormSet)
                    blnResult = True
                Else
                    blnResult = False
                End If
            Else
                Globals.FormDataDebug("Ignore dupicate from message " + objForm.strMessageId + " for form " +
                                      objFormSet.strFormName)
                blnResult = False
            End If
        End SyncLock
        Return blnResult
    End Function

    ' Parse a nearest neighbor reply into a form set
    Public Function ProcessNearestNeighbor(strFormName As String, strFormSubject As String, objMessage As Message) _
        As Boolean
        ' Only replies sent by SERVICE with source SYSTEM are accepted; other messages return
        ' False without touching any set.
        If objMessage.Sender.ToUpper <> "SERVICE" Or objMessage.Source.ToUpper <> "SYSTEM" Then
            Return False
        End If
        ' The subject must be exactly "INQUIRY: " plus the expected subject, compared without
        ' regard to case.
        If objMessage.Subject <> "INQUIRY: " + strFormSubject Then
            Return False
        End If

        ' Find the header line
        Dim strLines As String() = objMessage.Body.Split(vbLf)
        Dim intLine As Integer = 0
        For intLine = 0 To (strLines.Count - 1)
            ' When no line starts with this exact column header, the loop runs to completion and
            ' intLine ends equal to the line count.
            If strLines(intLine).StartsWith("CALL     Dist(nm @ DegT)        POSITION             REPORTED            COMMENT") Then
                Exit For
            End If
        Next intLine
        ' No header means the body is not a position table, so nothing is processed.
        If intLine >= strLines.Count Then
            Return False
        End If
        Dim objFormSet = GetFormSet(strFormName)
        ' Check for already processed this message in this form set
        For Each objForm In objFormSet.lstRecords
            Dim strMsgId As String = objForm.strMessageId
            Dim intPos As Integer = strMsgId.IndexOf("-"c)
            If intPos > 0 Then strMsgId = strMsgId.Substring(0, intPos)
            If objMessage.MessageId = strMsgId Then
                Return False
            End If
        Next objForm
        SyncLock Globals.objFormDataLock
            ' The set is cleared before loading, so the form always holds only the rows of the
            ' latest reply.
            objFormSet.ResetFormRecords()
            Dim strMessageId As String = objMessage.MessageId
            intLine += 1
            Dim intRecord As Integer = 1
            While intLine < strLines.Count - 1
                Dim strLine As String = strLines(intLine)
                ' A row needs more than 40 characters with "-" at offsets 29 and 40; header
                ' underlines and comment lines fail this test.
                If strLine.Length > 40 AndAlso strLine(29) = "-"c AndAlso strLine(40) = "-"c Then
                    Dim objForm As FormRecord = ParseNearestNeighborLine(strFormName, strFormSubject,
                                                                         strMessageId + "-" + intRecord.ToString("000"),
                                                                         strLine)
                    If objForm IsNot Nothing Then
                        ' Rows go straight into lstRecords rather than through AddFormRecord,
                        ' since the set was just cleared.
                        objFormSet.lstRecords.Add(objForm)
                        intRecord += 1
                    End If
                End If
                intLine += 1
            End While
        End SyncLock
        objFormSet.blnNewRecords = True
        objFormSet.blnNeedColUpdate = True
        ' The rebuilt set replaces the stored file, and exports are scheduled only when that write
        ' succeeded.
        If WriteFormData(objFormSet) = "" Then
            CheckAutoCSVGenerate(objFormSet)
            CheckAutoKMLGenerate(objFormSet)
        End If
        Return True
    End Function

    Private Function ParseNearestNeighborLine(strFormName As String, strFormSubject As String, strMessageId As String,
                                              strLine As String) As FormRecord
        ' Parses one fixed-column row of the reply table into a record. The offsets depend on that
        ' table's column layout.
        Dim objForm As FormRecord = New FormRecord
        objForm.strFormName = strFormName
        objForm.strSubject = strFormSubject
        objForm.strMessageId = strMessageId
        ' Columns: sender at 0-9, latitude at 27-35, longitude at 37-46, date at 49-64 and comment
        ' from 67 on. The "-" characters checked by the caller fall inside the latitude and
        ' longitude fields.
        objForm.strSender = Globals.CleanTrashCharacters(strLine.Substring(0, 10))
        objForm.dttDate = Globals.objSELSALORInterop.ParseGeneralDate(strLine.Substring(49, 16), Nothing)
        objForm.dblLatitude = Globals.ParseLatLong(strLine.Substring(27, 9))
        objForm.dblLongitude = Globals.ParseLatLong(strLine.Substring(37, 10))
        ' Every row is marked as grid-square located, so SetFormLocation-style upgrades and
        ' filters treat these as coarse positions.
        objForm.strLocSource = Globals.LocSourceToString(Globals.LocationSource.GridSquare)
        objForm.strMGRS = Globals.objSELSALORInterop.LatitudeLongitudeToMGRS(objForm.dblLatitude, objForm.dblLongitude)

        Dim objSender As FormValue = New FormValue
        objSender.enmType = FormValueType.MultiValue
        objSender.strLabel = "Sender"
        objSender.strValue = objForm.strSender
        objForm.lstValues.Add(objSender)

        Dim objRange As FormValue = MakeRangeValue(objForm)
        If objRange IsNot Nothing Then
            objForm.lstValues.Add(objRange)
        End If

        Dim objComment As FormValue = New FormValue
        objComment.enmType = FormValueType.Text
        objComment.strLabel = "Comment"
        ' The comment is the rest of the row after column 67, trimmed.
        objComment.strValue = strLine.Substring(67).Trim
        objForm.lstValues.Add(objComment)

        Return objForm
    End Function

    ' Make a range field based on where we are now
    Private Function MakeRangeValue(objForm As FormRecord) As FormValue
        ' A zero coordinate means no position, so no range field is made; callers skip Nothing.
        If objForm.dblLatitude = 0 Or objForm.dblLongitude = 0 Then
            Return Nothing
        End If
        Dim objRangeVal As FormValue = New FormValue
        objRangeVal.enmType = FormValueType.Number
        ' The range is measured from this station's current position, so it is fixed at the time
        ' the record was read or received.
        Dim objOurPosition As Globals.LatitudeLongitude = Globals.GetOurPosition()
        Dim objReportPos As Globals.LatitudeLongitude = New Globals.LatitudeLongitude(True)
        objReportPos.dblLatitude = objForm.dblLatitude
        objReportPos.dblLongitude = objForm.dblLongitude
        Dim objRangeBearing As Globals.RangeBearing = Globals.RangeAndBearing(objOurPosition, objReportPos)
        Dim dblRange As Double = objRangeBearing.dblRange
        If Globals.blnDistanceMiles Then
            objRangeVal.strLabel = "Range (mi)"
            dblRange = dblRange * Globals.dblKmToMiles
            ' The range is stored as text with one decimal, for example 12.36 becomes "12.4", in a
            ' Number field whose label names the unit.
            objRangeVal.strValue = dblRange.ToString("F1")
        Else
            objRangeVal.strLabel = "Range (km)"
            objRangeVal.strValue = dblRange.ToString("F1")
        End If
        Return objRangeVal
    End Function

    Public Function ProcessFormDataSection(objMessage As Message, strData As String) As FormRecord
        ' Builds a FormRecord from a message's form-data text: one "label:type:choices=value"
        ' entry per line. It returns Nothing when the entries name no form through MapFileName.
        Dim objForm As FormRecord = New FormRecord
        objForm.strSubject = objMessage.Subject
        objForm.strMessageId = objMessage.MessageId
        ' The message's own id is added first as a value, so GetStandardParameters sets
        ' strMessageId even if the form text omits it.
        Dim value As FormValue = New FormValue
        value.strLabel = "MessageId"
        value.strValue = objMessage.MessageId
        value.enmType = FormValueType.Text
        objForm.lstValues.Add(value)
        Dim sr As StringReader = New StringReader(strData)
        While True
            Dim strLine As String = sr.ReadLine
            If strLine Is Nothing Then
                Exit While
            End If
            ' Blank lines are skipped; lines without "=" are dropped by ParseFormValue.
            If strLine = "" Then
                Continue While
            End If
            Dim objValue As FormValue = ParseFormValue(strLine)
            If objValue IsNot Nothing Then
                objForm.lstValues.Add(objValue)
            End If
        End While
        GetStandardParameters(objForm, objForm.lstValues)
        ' Without MapFileName there is no form set to put the record in, so the message is logged
        ' and ignored.
        If objForm.strFormName = "" Then
            Globals.EventsLog("*** Form data missing MapFileName entry for message " + objMessage.MessageId, True)
            Return Nothing
        End If
        ' The message sender fills in when the form data gave none.
        If objForm.strSender = "" Then
            objForm.strSender = objMessage.Sender
        End If
        ' SetFormLocation may replace the form coordinates with header or address positions and
        ' always sets strLocSource.
        SetFormLocation(objForm, objMessage)
        Dim tspSpan As TimeSpan = objForm.dttDate - objMessage.MessageDate
        ' A form date more than 10000 hours from the message date is treated as bad: one 500 days
        ' away (12000 hours) is replaced by the message date, while one 400 days away (9600 hours)
        ' is kept.
        If Math.Abs(tspSpan.TotalHours) > 10000 Then
            objForm.dttDate = objMessage.MessageDate
        End If

        ' For DYFI reports, grab additional data out of the JSON on the end of the message body
        If objForm.strFormName = "DYFI Map" Then
            ' DYFI Map forms carry extra answers in a JSON block after the body, which
            ' ParseDYFIjson turns into more values.
            ParseDYFIjson(objForm, objMessage)
        End If

        ' Strip out the standard fields that we already have for future compatibility
        Dim lstNewValues As List(Of FormValue) = New List(Of FormValue)
        For Each objOneValue In objForm.lstValues
            If aryStandardFormColumns.Contains(objOneValue.strLabel) Then
                Continue For
            End If
            lstNewValues.Add(objOneValue)
        Next objOneValue
        objForm.lstValues = lstNewValues
        ' Sender was stripped above as a standard label, so this puts it back as a MultiValue
        ' field and adds the range.
        AddSenderAndRange(objForm)
        Return objForm
    End Function

    ' Set the form location based on the internal data and the location from the location header
    Private Sub SetFormLocation(objForm As FormRecord, objMessage As Message)
        ' Decides where the record's coordinates came from and fills missing ones. The result is
        ' always written to strLocSource, and MGRS is recomputed from the final coordinates.
        Dim enmSource As Globals.LocationSource = Globals.LocationSource.Unspecified
        ' If no lat/long, then try to find it from the header
        If objForm.dblLatitude = 0 Or objForm.dblLongitude = 0 Then
            Dim objLoc As Globals.LatitudeLongitude = GetAlternateCoordinates(objForm, objMessage)
            If objLoc IsNot Nothing AndAlso objLoc.blnValid Then
                objForm.dblLatitude = objLoc.dblLatitude
                objForm.dblLongitude = objLoc.dblLongitude
                enmSource = objLoc.enmLocSource
            End If
        Else ' Got coordinates -- make sure that we have a location source
            ' Four label spellings are checked in turn for a source the form itself gave.
            Dim strLocSource As String = objForm.GetFieldValue("Source of coordinates")
            If strLocSource = "" Then
                strLocSource = objForm.GetFieldValue("Location_Source")
            End If
            If strLocSource = "" Then
                strLocSource = objForm.GetFieldValue("Location source")
            End If
            If strLocSource = "" Then
                strLocSource = objForm.GetFieldValue("Location Source")
            End If
            ' A grid-square source, or a DYFI form with no source at all, gives only a coarse
            ' position. It is replaced when the header or an address lookup gives a GPS,
            ' user-specified or address position.
            If (strLocSource = "" And objForm.strFormName = "DYFI Map") Or strLocSource.ToLower.Contains("grid square") Then
                enmSource = Globals.LocationSource.GridSquare
                Dim objLoc As Globals.LatitudeLongitude = GetAlternateCoordinates(objForm, objMessage)
                If objLoc IsNot Nothing AndAlso objLoc.blnValid AndAlso
                   (objLoc.enmLocSource = Globals.LocationSource.GPS Or objLoc.enmLocSource = Globals.LocationSource.Specified Or
                    objLoc.enmLocSource = Globals.LocationSource.AddressLookup) Then
                    objForm.dblLatitude = objLoc.dblLatitude
                    objForm.dblLongitude = objLoc.dblLongitude
                    enmSource = objLoc.enmLocSource
                    ' The better source is also recorded as a visible field unless the form
                    ' already had one.
                    If objForm.GetFieldValue("Source of coordinates") = "" Then
                        AddFormValue(objForm, "Source of coordinates:T=" + Globals.LocSourceToString(objLoc.enmLocSource))
                    End If
                End If
            ElseIf strLocSource <> "" Then
                ' Known source texts map to their enum values; any other text leaves the source
                ' Unspecified.
                Dim strSource = strLocSource.ToLower
                If strSource = "form entry" Then
                    enmSource = Globals.LocationSource.FormEntry
                ElseIf strSource = "gps" Then
                    enmSource = Globals.LocationSource.GPS
                ElseIf strSource = "specified" Or strSource = "user specified" Then
                    enmSource = Globals.LocationSource.Specified
                ElseIf strSource = "grid square" Then
                    enmSource = Globals.LocationSource.GridSquare
                End If
            Else
                ' No location source given.  See if the header has one
                Dim objLoc As Globals.LatitudeLongitude = Globals.ParseHeaderLocation(objMessage, False)
                If objLoc IsNot Nothing Then
                    If objLoc.blnValid Then
                        enmSource = objLoc.enmLocSource
                    End If
                End If
            End If
        End If
        objForm.strLocSource = Globals.LocSourceToString(enmSource)
        ' MGRS is rebuilt only when both coordinates are non-zero, so a record without a position
        ' keeps whatever MGRS it had.
        If objForm.dblLatitude <> 0 And objForm.dblLongitude <> 0 Then
            objForm.strMGRS = Globals.objSELSALORInterop.LatitudeLongitudeToMGRS(objForm.dblLatitude, objForm.dblLongitude)
        End If
    End Sub

    ' Find coordinates for a form message based on the location field or the sender's address
    Public Function GetAlternateCoordinates(objForm As FormRecord, objMessage As Message) As Globals.LatitudeLongitude
        ' Prefers the message header location when its source is GPS or user-specified. Otherwise
        ' it tries an address lookup, and falls back to the weaker header location (or Nothing)
        ' when the lookup gives nothing.
        Dim objLoc As Globals.LatitudeLongitude = Globals.ParseHeaderLocation(objMessage, False)
        If objLoc Is Nothing OrElse (objLoc.enmLocSource <> Globals.LocationSource.GPS And
                                     objLoc.enmLocSource <> Globals.LocationSource.Specified) Then
            Dim objLoc2 As Globals.LatitudeLongitude = GetLocationFromAddress(objForm)
            ' A Nothing lookup keeps the header result; callers still check blnValid themselves.
            If objLoc2 IsNot Nothing Then
                objLoc = objLoc2
            End If
        End If
        Return objLoc
    End Function

    ' Parse extra fields out of a DYFI form
    Public Function ParseDYFIjson(objForm As FormRecord, objMessage As Message) As Boolean
        ' The markers are found in an uppercased copy of the body so their case does not matter;
        ' without either marker the form gets no extra fields.
        Dim intIndex As Integer = objMessage.Body.ToUpper.IndexOf("--- BEGIN JSON ---")
        If intIndex < 0 Then
            Return False
        End If
        ' The start marker is 18 characters; stepping 19 also skips the character after it, and
        ' the Trim below removes any remaining whitespace.
        intIndex += 19
        Dim intEndIndex As Integer = objMessage.Body.ToUpper.IndexOf("--- END JSON ---")
        If intEndIndex < 0 Then
            Return False
        End If
        Dim strJson As String = objMessage.Body.Substring(intIndex, intEndIndex - intIndex).Trim
        Dim objDFYIjson As DYFIform = Nothing
        Try
            ' Malformed JSON returns False and leaves the record exactly as ProcessFormDataSection
            ' built it.
            objDFYIjson = JsonSerializer(Of DYFIform).DeSerialize(strJson)
        Catch ex As Exception
            Return False
        End Try
        If objDFYIjson Is Nothing Then
            Return False
        End If
        ' Each answer is added through AddFormValue as a multivalue field with a fixed choice
        ' list, so AnalyzeColumns offers every choice even if no report used it.
        AddFormValue(objForm, "What was your situation during the earthquake:M:inside,outside=" +
                     objDFYIjson.fldSituation_situation)
        AddFormValue(objForm,
                     "If you were inside a building, what floor were you on:M:underground,ground,floor2,floor3=" +
                     objDFYIjson.fldSituation_floor)
        AddFormValue(objForm,
                     "If you were inside a building, how tall was it:M:story1,story2,story3=" +
                     objDFYIjson.fldSituation_structureStories)
        AddFormValue(objForm, "Were you asleep:M:no,slept,woke=" + objDFYIjson.fldSituation_sleep)
        AddFormValue(objForm,
                     "How would you describe the shaking:M:Not Specified,Not felt,Weak,Mild,Moderate,Strong,Violent=" +
                     objDFYIjson.fldExperience_shaking)
        AddFormValue(objForm, "How did you react:M:0,1,2=" + objDFYIjson.fldExperience_reaction)
        AddFormValue(objForm, "How did you respond:M:no_action,doorway,duck,ran_outside=" + objDFYIjson.fldExperience_response)
        AddFormValue(objForm, "Was it difficult to stand and/or walk:M:0,1=" + objDFYIjson.fldExperience_stand)
        AddFormValue(objForm, "Did you notice any swinging of doors or other free-hanging objects:M:0,1 slight, 1 violent=" + objDFYIjson.fldEffects_doors)
        AddFormValue(objForm, "Did you hear creaking or other noises:M:0,1 slight, 1 loud=" + objDFYIjson.fldEffects_sounds)
        AddFormValue(objForm, "Did objects rattle, topple over, or fall off shelves:M:Not specified,No,Rattled slightly,Rattled loudly,A few toppled or fell off,Many fell off,Nearly everything fell off=" + objDFYIjson.fldEffects_shelved)
        AddFormValue(objForm, "Did pictures on walls move or get knocked askew:M:0,1 did_not_fall,1 some_fell=" + objDFYIjson.fldEffects_pictures)
        AddFormValue(objForm, "Did any furniture or appliances slide, topple over, or become displaced:M:Not specified,0,1=" + objDFYIjson.fldEffects_furniture)
        AddFormValue(objForm, "Was a heavy appliance affected:M:0,fell,shifted,shifted_foot,overturned=" + objDFYIjson.fldEffects_appliances)
        AddFormValue(objForm, "Were free-standing walls or fences damaged:M:0,cracked,fell_partial,fell_complete=" + objDFYIjson.fldEffects_walls)
        AddFormValue(objForm, "Was there any damage to the building:M:YES,NO=" + objDFYIjson.BuildingDamage)
        AddFormValue(objForm, "Language:M=" + objDFYIjson.language)
        AddFormValue(objForm, "User ID:T=" + objDFYIjson.user_id)
        AddFormValue(objForm, "User ID type:M=" + objDFYIjson.user_id_type)
        AddFormValue(objForm, "Tortatra form version:T=" + objDFYIjson.form_version)

        ' Get individual damage items
        AddBuildingDamage(objForm, objDFYIjson, "_crackmin",
                          "Hairline cracks in walls")
        AddBuildingDamage(objForm, objDFYIjson, "_crackwallfew",
                          "A few large cracks in walls")
        AddBuildingDamage(objForm, objDFYIjson, "_crackwallmany",
                          "Many large cracks in walls")
        AddBuildingDamage(objForm, objDFYIjson, "_tilesfell",
                          "Ceiling tiles or lighting fixtures fell")
        AddBuildingDamage(objForm, objDFYIjson, "_crackchim",
                          "Cracks in chimney")
        AddBuildingDamage(objForm, objDFYIjson, "_crackwindows",
                          "One or several cracked windows")
        AddBuildingDamage(objForm, objDFYIjson, "_brokenwindows",
                          "Many windows cracked or some broken out")
        AddBuildingDamage(objForm, objDFYIjson, "_masonryfell",
                          "Masonry fell from block or brick wall(s)")
        AddBuildingDamage(objForm, objDFYIjson, "_majoroldchim",
                          "Old chimney, major damage or fell down")
        AddBuildingDamage(objForm, objDFYIjson, "_majormodernchim",
                          "Modern chimney, major damage or fell down")
        AddBuildingDamage(objForm, objDFYIjson, "_tiltedwall",
                          "Side walls tilted over/collapsed completely")
        AddBuildingDamage(objForm, objDFYIjson, "_porch",
                          "Separation of porch, balcony, or other addition from building")
        AddBuildingDamage(objForm, objDFYIjson, "_move",
                          "Building permanently shifted over foundation")

        ' The JSON address is used only when the form gave none, and it is added as a visible
        ' Address field unless one exists.
        If objForm.strAddress = "" And objDFYIjson.ciim_mapAddress <> "" Then
            objForm.strAddress = Globals.CleanTrashCharacters(objDFYIjson.ciim_mapAddress)
            If objForm.GetFieldValue("Address") = "" Then
                AddFormValue(objForm, "Address:T=" + objForm.strAddress)
            End If
        End If

        ' JSON coordinates fill only a zero coordinate; non-zero ones from the form or header are
        ' kept.
        If objDFYIjson.ciim_mapLat <> "" And objForm.dblLatitude = 0 Then
            objForm.dblLatitude = Globals.ConvertStringToDouble(objDFYIjson.ciim_mapLat, "ParseDYFIjson Latitude")
        End If
        If objDFYIjson.ciim_mapLon <> "" And objForm.dblLongitude = 0 Then
            objForm.dblLongitude = Globals.ConvertStringToDouble(objDFYIjson.ciim_mapLon, "ParseDYFIjson Longitude")
        End If

        Dim blnCheckAddress As Boolean = False
        ' A North American callsign reporting from east of the prime meridian or south of the
        ' equator is treated as suspect, which forces the address lookup below.
        If ((objForm.dblLongitude > 0 Or objForm.dblLatitude < 0) And objForm.strSender <> "" AndAlso
             Globals.objSELSALORInterop.NorthAmericanCallsign(objForm.strSender)) Then
            blnCheckAddress = True
        End If

        ' Try to look up the address if we have one
        If (objForm.strAddress <> "" And (objForm.dblLongitude = 0 Or objForm.dblLatitude = 0 Or blnCheckAddress Or
              objForm.strLocSource = "" Or (objForm.strLocSource.ToLower.Contains("grid square"))) AndAlso
            Globals.objSELSALORInterop.HaveInternetConnection("FormData.ParseDYFIjson")) Then
            ' Get map data
            Dim objLoc As TortatraInterop.Enumerations.LatitudeLongitude =
                             Globals.objSELSALORInterop.AddressToCoordinates(objForm.strAddress)
            ' The lookup runs when an address exists, internet is available, and a coordinate is
            ' zero, the position is suspect, or the source is empty or grid square. A valid result
            ' replaces the coordinates, source and MGRS.
            If objLoc IsNot Nothing AndAlso objLoc.blnValid Then
                objForm.dblLatitude = objLoc.dblLatitude
                objForm.dblLongitude = objLoc.dblLongitude
                objForm.strLocSource = Globals.LocSourceToString(Globals.LocationSource.AddressLookup)
                If objForm.GetFieldValue("Source of coordinates") = "" Then
                    AddFormValue(objForm,
                            "Source of coordinates:T=" + Globals.LocSourceToString(Globals.LocationSource.AddressLookup))
                End If
                objForm.strMGRS = Globals.objSELSALORInterop.LatitudeLongitudeToMGRS(objForm.dblLatitude, objForm.dblLongitude)
            End If
        End If

        ' "Was earthquake felt" is added only if the form lacks it, and becomes Yes only when the
        ' JSON felt value is exactly "1".
        If objForm.GetFieldValue("Was earthquake felt") = "" Then
            Dim strAnswer = "No"
            If objDFYIjson.fldSituation_felt = "1" Then
                strAnswer = "Yes"
            End If
            AddFormValue(objForm, "Was earthquake felt:M:Yes,No=" + strAnswer)
        End If

        ' The intensity is added as a Number field so numeric filters can compare it, but only
        ' when the form lacks it and the JSON has a value.
        If objForm.GetFieldValue("Estimated numeric intensity(Modified Mercalli Scale)") = "" And
            objDFYIjson.mapmmscale <> "" Then
            AddFormValue(objForm,
                         "Estimated numeric intensity(Modified Mercalli Scale):N=" + objDFYIjson.mapmmscale)
        End If
        ' An unset date, the DateTime default, is filled from the JSON event time.
        If objForm.dttDate = Nothing Then
            objForm.dttDate = Globals.objSELSALORInterop.ParseGeneralDate(objDFYIjson.ciim_time, Nothing)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Adds one Yes/No field by substring test: a damage text containing "_crackmin" sets "Hairline
    ''' cracks in walls" to Yes.
    ''' </summary>
    Private Sub AddBuildingDamage(objForm As FormRecord, objDYFI As DYFIform, strItem As String, strLabel As String)
        Dim strAnswer = "No"
        If objDYFI.d_text.Contains(strItem) Then
            strAnswer = "Yes"
        End If
        AddFormValue(objForm, strLabel + ":M:Yes,No=" + strAnswer)
    End Sub

    ''' <summary>
    ''' Parses one "label:type:choices=value" string and appends it; strings without "=" are
    ''' silently dropped.
    ''' </summary>
    Private Sub AddFormValue(objForm As FormRecord, strEntry As String)
        Dim objValue = ParseFormValue(strEntry)
        If objValue IsNot Nothing Then
            objForm.lstValues.Add(objValue)
        End If
    End Sub

    ' Parse a formvalue from an input line
    Private Function ParseFormValue(strEntry As String) As FormValue
        ' Splits an entry at the first "=", so the value itself may contain further "="
        ' characters.
        Dim intNdx As Integer = strEntry.IndexOf("="c)
        ' No "=" at all, or a leading "=" that would leave an empty label, means the entry is not
        ' a field.
        If intNdx <= 0 Then
            Return Nothing
        End If
        Dim objValue As FormValue = New FormValue
        Dim strLabel As String = strEntry.Substring(0, intNdx).Trim
        ' "|" in the value becomes a space because it separates fields in stored records.
        Dim strInputValue As String = strEntry.Substring(intNdx + 1).Replace("|"c, " "c).Trim
        ' The label part splits on ":" into name, optional type code and optional comma-separated
        ' choices.
        Dim aryLabel As String() = strLabel.Split(":"c)
        Dim strLabelName As String = aryLabel(0).Trim
        If aryLabel.Count >= 2 Then
            ' The M test ignores case and surrounding spaces, and Sender is always MultiValue
            ' whatever its code; an N code must match exactly, and any other code means Text.
            If aryLabel(1).Trim = "M" Or strLabelName = "Sender" Then
                objValue.enmType = FormValueType.MultiValue
            ElseIf aryLabel(1) = "N" Then
                objValue.enmType = FormValueType.Number
            Else
                objValue.enmType = FormValueType.Text
            End If
            If aryLabel.Count >= 3 Then
                Dim aryChoices() As String = aryLabel(2).Split(","c)
                For Each strChoice In aryChoices
                    ' Empty choices and those starting with "-" are left out of the list.
                    If strChoice Is Nothing OrElse strChoice.Trim = "" OrElse strChoice.StartsWith("-") Then
                        Continue For
                    End If
                    objValue.lstChoices.Add(strChoice.Trim)
                Next strChoice
            End If
        Else
            ' A label with no type code is plain text.
            objValue.enmType = FormValueType.Text
        End If
        objValue.strLabel = strLabelName
        If strLabelName = "Sender" Then
            ' Sender values are cleaned here as in GetStandardParameters, so both parse paths
            ' agree.
            objValue.strValue = Globals.CleanTrashCharacters(strInputValue)
        Else
            objValue.strValue = strInputValue
        End If
        Return objValue
    End Function

    ' Set up form columns only if we have to
    Public Sub SetupColumns(objFormSet As FormSet)
        ' Columns are rebuilt only when they were never built or a change flagged them, since
        ' AnalyzeColumns scans every value of every record.
        If objFormSet.dicColumns IsNot Nothing And objFormSet.blnNeedColUpdate = False Then
            Return
        End If
        AnalyzeColumns(objFormSet)
    End Sub

    ' Analyze columns and add them to the dictionary
    Public Sub AnalyzeColumns(objFormSet As FormSet)
        ' A new sorted dictionary keyed by label means columns come out in label order, which sets
        ' the column order of CSV, KML and schema output. Any selections on old columns are lost
        ' until filters are applied again.
        objFormSet.dicColumns = New SortedDictionary(Of String, FormColumn)
        'Clean up the data
        Dim objCol As FormColumn
        SyncLock Globals.objFormDataLock
            For Each objForm In objFormSet.lstRecords
                For Each objValue In objForm.lstValues
                    ' The first record seen with a label fixes the column's type; later records
                    ' with the same label do not change it.
                    If objFormSet.dicColumns.ContainsKey(objValue.strLabel) = False Then
                        objCol = New FormColumn
                        objCol.strName = objValue.strLabel
                        objCol.enmType = objValue.enmType
                        ' Text columns start with the "*" contains operator, matching
                        ' ClearFilterSelections.
                        If objCol.enmType = FormValueType.Text Then
                            objCol.strSelectOperator = "*"
                        End If
                        objCol.strColor = Globals.objFormData.strNoSelectColor
                        objFormSet.dicColumns.Add(objValue.strLabel, objCol)
                    Else
                        objCol = objFormSet.dicColumns(objValue.strLabel)
                    End If
                    ' For multivalue columns the declared choices and the values actually used are
                    ' merged into one sorted, duplicate-free set.
                    If objCol.enmType = FormValueType.MultiValue Then
                        If objCol.dicValues Is Nothing Then
                            objCol.dicValues = New SortedDictionary(Of String, String)
                        End If
                        For Each strChoice In objValue.lstChoices
                            If objCol.dicValues.ContainsKey(strChoice) = False Then
                                objCol.dicValues.Add(strChoice, "")
                            End If
                        Next strChoice
                        If objCol.dicValues.ContainsKey(objValue.strValue) = False Then
                            objCol.dicValues.Add(objValue.strValue, "")
                        End If
                    End If
                Next objValue
            Next objForm
            ' Add the aggregated list as values to the multivalue columns
            For Each objColumn In objFormSet.dicColumns
                objCol = objColumn.Value
                If objCol.enmType = FormValueType.MultiValue Then
                    ' The sorted set is flattened into lstValues, giving the selection list its
                    ' items in key order, and the temporary dictionary is then released.
                    objCol.lstValues = New List(Of String)
                    For Each objOne In objCol.dicValues
                        objCol.lstValues.Add(objOne.Key)
                    Next objOne
                    objCol.dicValues = Nothing ' Delete the dictionary that we are done with
                End If
            Next objColumn
            ' Clearing the flag under the lock means a record added during the rebuild raises it
            ' again afterwards.
            objFormSet.blnNeedColUpdate = False
        End SyncLock
    End Sub

    ' Read form info from INI file and set default selections for fields
    Public Sub SetupFilterSelections(objFormSet As FormSet)
        ' Opens the INI file and builds the columns first, because the per-column selections below
        ' are keyed by column name.
        objFormSet.OpenIniFile()
        SetupColumns(objFormSet)
        ' The INI defaults apply when a key is absent: filters enabled, text fields unfiltered, a
        ' date window running from 24 hours ago to now.
        objFormSet.blnEnableMapFilters = objFormSet.objIniFile.GetBoolean("Main", "Enable Map Filters",
                                                                         True)
        objFormSet.blnFilterTextFields = objFormSet.objIniFile.GetBoolean("Main", "Filter text fields",
                                                                         False)
        objFormSet.blnFilterSummary = objFormSet.objIniFile.GetBoolean("Main", "Filter Summary", False)
        objFormSet.blnFilterCSV = objFormSet.objIniFile.GetBoolean("CSV File", "Filter CSV", False)
        objFormSet.blnFilterKML = objFormSet.objIniFile.GetBoolean("CSV File", "Filter KML", False)
        objFormSet.blnFilterExport = objFormSet.objIniFile.GetBoolean("Export File", "Filter Export", False)
        objFormSet.blnMustMatchAll = objFormSet.objIniFile.GetBoolean("Main", "Must Match All",
                                                                     False)
        ' The stored integer is cast straight to FormMapRangeType; 0 is the default.
        objFormSet.enmDateLimit = CType(objFormSet.objIniFile.GetInteger("Main", "Date Limit Map", 0), FormMapRangeType)
        objFormSet.intDisplayHours = objFormSet.objIniFile.GetInteger("Main", "Display Hours", 0)
        objFormSet.blnLimitStartDateMap =
            objFormSet.objIniFile.GetBoolean("Main", "Limit Start Date Map", True)
        objFormSet.blnLimitEndDateMap = objFormSet.objIniFile.GetBoolean("Main", "Limit End Date Map",
                                                                        True)
        objFormSet.dttStartDateMap = objFormSet.objIniFile.GetDateTime("Main", "Start Date Map",
                                                                      DateTime.Now.AddHours(-24))
        objFormSet.dttEndDateMap = objFormSet.objIniFile.GetDateTime("Main", "End Date Map", DateTime.Now)
        For Each objCol In objFormSet.dicColumns
            Dim objColumn As FormColumn = objCol.Value
            ' Each column is reset first, multivalue to "(Ignore)" and others to empty, so a
            ' column with no INI entry ends up unfiltered.
            If objColumn.enmType = FormValueType.MultiValue Then
                objColumn.strSelectValue = strNoMatch
            Else
                objColumn.strSelectValue = ""
            End If
            ' Entries take the form "value|color|operator", for example "Heavy|Red|GE" selects
            ' Heavy, colors Red and compares with ">=".
            Dim ary() As String = objFormSet.objIniFile.GetString("Map Selection", objColumn.strName, "").Split("|"c)
            If ary.Count >= 2 Then
                objColumn.strSelectValue = ary(0)
                ' A color slot of "True" or "False" is read as Red or no color.
                If ary(1) = "True" Then
                    objColumn.strColor = "Red"
                ElseIf ary(1) = "False" Then
                    objColumn.strColor = strNoSelectColor
                Else
                    objColumn.strColor = ary(1)
                End If
            End If
            If ary.Count >= 3 Then
                ' Operator codes map to the comparison strings CheckFilterMatch understands;
                ' unknown codes leave the operator unchanged.
                Dim strOperator As String = ary(2)
                If strOperator = "LT" Then
                    objColumn.strSelectOperator = "<"
                ElseIf strOperator = "LE" Then
                    objColumn.strSelectOperator = "<="
                ElseIf strOperator = "EQ" Then
                    objColumn.strSelectOperator = "="
                ElseIf strOperator = "NE" Then
                    objColumn.strSelectOperator = "<>"
                ElseIf strOperator = "GE" Then
                    objColumn.strSelectOperator = ">="
                ElseIf strOperator = "GT" Then
                    objColumn.strSelectOperator = ">"
                ElseIf strOperator = "STAR" Then
                    objColumn.strSelectOperator = "*"
                ElseIf strOperator = "NOTSTAR" Then
                    objColumn.strSelectOperator = Globals.objFormData.strNoMatchTextFilter
                End If
            End If

            ' Non-text columns default to appearing in the summary and text columns do not, unless
            ' the INI says otherwise.
            Dim blnDefault As Boolean = objColumn.enmType <> FormValueType.Text
            objColumn.blnIncludeInSummary = objFormSet.objIniFile.GetBoolean("Summary Selection", objColumn.strName, blnDefault)
        Next objCol
        ' A current named filter is applied last, so its settings override the INI selections just
        ' loaded.
        If objFormSet.strCurrentFilter <> "" Then
            SetFormFilter(objFormSet, objFormSet.strCurrentFilter)
        End If
    End Sub

    ' Set up the filter for a form, based on its name -- Return "" if ok or error message if not
    Public Function SetFormFilter(objFormSet As FormSet, strFilterName As String) As String
        ' A blank or "(none)" name clears the current filter and all selections, and reports
        ' success.
        If IsFilterName(strFilterName) = False Then
            objFormSet.strCurrentFilter = ""
            ClearFilterSelections(objFormSet)
            Return ""
        End If
        Dim objFilterSet As FilterSet = Nothing
        For Each objSet In objFormSet.lstFilterSet
            ' The name match ignores case under Option Compare Text, and the first matching filter
            ' is used.
            If objSet.strFilterName = strFilterName Then
                objFilterSet = objSet
                Exit For
            End If
        Next objSet
        ' An unknown name returns an error and leaves the current settings and strCurrentFilter
        ' unchanged.
        If objFilterSet Is Nothing Then
            Return "No such filter set: " + strFilterName
        End If
        objFormSet.strCurrentFilter = strFilterName
        objFormSet.strDefaultColor = objFilterSet.strDefaultColor
        objFormSet.strMultiColor = objFilterSet.strMultiColor
        objFormSet.strHomeColor = objFilterSet.strHomeColor
        objFormSet.blnShowAllPoints = objFilterSet.blnShowAllPoints
        objFormSet.blnFilterTextFields = objFilterSet.blnFilterTextFields
        objFormSet.blnMustMatchAll = objFilterSet.blnMustMatchAll
        objFormSet.enmDateLimit = objFilterSet.enmDateLimit
        objFormSet.intDisplayHours = objFilterSet.intDisplayHours
        objFormSet.blnLimitStartDateMap = objFilterSet.blnLimitStartDateMap
        objFormSet.blnLimitEndDateMap = objFilterSet.blnLimitEndDateMap
        objFormSet.dttStartDateMap = objFilterSet.dttStartDateMap
        objFormSet.dttEndDateMap = objFilterSet.dttEndDateMap
        ' dicColumns must be built before this runs. Columns are paired with filter items by name,
        ' ignoring case.
        For Each objCol In objFormSet.dicColumns
            Dim objColumn As FormColumn = objCol.Value
            Dim objFilterColumn As FilterItem = Nothing
            For Each objItem In objFilterSet.lstFilterItems
                If objColumn.strName.ToUpper = objItem.strColumnName.ToUpper Then
                    objFilterColumn = objItem
                    Exit For
                End If
            Next objItem
            ' Columns without a matching item keep their current selection, and items for columns
            ' that no longer exist are ignored.
            If objFilterColumn IsNot Nothing Then
                objColumn.strSelectOperator = objFilterColumn.strSelectOperator
                objColumn.strSelectValue = objFilterColumn.strSelectValue
                objColumn.strColor = objFilterColumn.strColor
            End If
        Next objCol
        Return ""
    End Function

    ' Clear filter selections
    Public Sub ClearFilterSelections(objFormSet As FormSet)
        ' Only colors, show-all and column selections are reset; date limits and match mode keep
        ' their values.
        objFormSet.strDefaultColor = "Blue"
        objFormSet.strMultiColor = "White"
        objFormSet.strHomeColor = "Green"
        objFormSet.blnShowAllPoints = True
        For Each objCol In objFormSet.dicColumns
            Dim objColumn As FormColumn = objCol.Value
            objColumn.strSelectValue = ""
            objColumn.strColor = strNoSelectColor
            ' Text columns return to the "*" contains operator and all others to "=".
            If objColumn.enmType = FormValueType.Text Then
                objColumn.strSelectOperator = "*"
            Else
                objColumn.strSelectOperator = "="
            End If
        Next objCol
    End Sub


    ' Check if form data record is selectable by filter fields
    Public Function CheckFormDataSelected(objForm As FormRecord, objFormSet As FormSet) As MarkerState
        ' Decides whether a record's marker is shown and with which pin color, applying the date
        ' window, position, then column selections.
        Dim objResult As MarkerState = New MarkerState

        ' First check if outside of date limit
        Select Case objFormSet.enmDateLimit
            Case FormMapRangeType.HoursOld
                ' The record's age is measured against the current UTC time. A DisplayHours of 0
                ' means no age limit; with 24, a record 30 hours old is hidden.
                Dim dblSpan As Double = (DateTime.UtcNow - objForm.dttDate).TotalHours
                If dblSpan > objFormSet.intDisplayHours And objFormSet.intDisplayHours <> 0 Then
                    objResult.blnShowMarker = False
                    Return objResult
                End If
            Case FormMapRangeType.DateRange
                ' Each end of the date range is applied only when its limit flag is set.
                If objFormSet.blnLimitStartDateMap Then
                    If objForm.dttDate < objFormSet.dttStartDateMap Then
                        objResult.blnShowMarker = False
                        Return objResult
                    End If
                End If
                If objFormSet.blnLimitEndDateMap Then
                    If objForm.dttDate > objFormSet.dttEndDateMap Then
                        objResult.blnShowMarker = False
                        Return objResult
                    End If
                End If
        End Select
        ' A zero coordinate cannot be placed on a map, so such records are never shown.
        If objForm.dblLatitude = 0 Or objForm.dblLongitude = 0 Then
            objResult.blnShowMarker = False
            Return objResult
        End If

        ' Now check if the form is selected
        Dim blnHaveFilter As Boolean = False
        ' With filters disabled every dated, placed record is shown in the default color.
        If objFormSet.blnEnableMapFilters = False Then
            objResult.blnShowMarker = True
            objResult.objPinColor = objFormSet.GetMarkerPin(objFormSet.strDefaultColor)
            Return objResult
        End If

        ' Check if we have any selects that might match
        For Each objCol In objFormSet.dicColumns
            Dim objColumn As FormColumn = objCol.Value
            ' A multivalue column counts as an active filter once it has a real selection; a
            ' number column needs a numeric selection; text columns count only when text filtering
            ' is enabled.
            If objColumn.enmType = FormValueType.MultiValue And
                (objColumn.strSelectValue <> Globals.objFormData.strNoMatch And
                 objColumn.strSelectValue <> "") Then
                blnHaveFilter = True
                Exit For
            End If
            If objColumn.enmType = FormValueType.Number Then
                If (objColumn.strSelectValue <> Globals.objFormData.strNoMatch And objColumn.strSelectValue <> "" And
                    objColumn.strSelectValue <> "-") AndAlso Globals.CheckNumeric(objColumn.strSelectValue) Then
                    blnHaveFilter = True
                    Exit For
                End If
            Else
                If objFormSet.blnFilterTextFields Then
                    If objColumn.strSelectValue <> Globals.objFormData.strNoMatch And
                    objColumn.strSelectValue <> "" Then
                        blnHaveFilter = True
                    End If
                End If
            End If
        Next objCol

        ' Without any active filter every record passes in the default color, skipping the
        ' per-value matching below.
        If Not blnHaveFilter Then
            objResult.blnShowMarker = True
            objResult.objPinColor = objFormSet.GetMarkerPin(objFormSet.strDefaultColor)
            Return objResult
        End If

        ' blnShowAllPoints decides the starting visibility: when set, unmatched records are still
        ' shown in the default color.
        Dim blnShowAll As Boolean = objFormSet.blnShowAllPoints
        Dim strColor As String = objFormSet.strDefaultColor
        Dim blnSetColor As Boolean = False
        objResult.blnShowMarker = False
        Dim blnAllMatch As Boolean = True
        For Each objValue In objForm.lstValues
            If objFormSet.dicColumns.ContainsKey(objValue.strLabel) = True Then
                Dim objColumn = objFormSet.dicColumns(objValue.strLabel)
                ' Only values whose label has a column are checked; a record with no value for a
                ' filtered column is not counted as a miss.
                If CheckFilterMatch(objColumn, objValue) Then
                    blnShowAll = True
                    ' The first colored match sets the pin color. A later match with a different
                    ' real color switches to the multi color, so Red then Blue gives
                    ' strMultiColor.
                    If blnSetColor And strColor <> objColumn.strColor And
                       objColumn.strColor <> Globals.objFormData.strNoSelectColor Then
                        strColor = objFormSet.strMultiColor
                    ElseIf objColumn.strColor <> Globals.objFormData.strNoSelectColor Then
                        strColor = objColumn.strColor
                        blnSetColor = True
                    End If
                Else
                    ' A column with a real selection that this value does not meet marks the
                    ' record as not matching all.
                    If objColumn.strSelectValue <> Globals.objFormData.strNoMatch And
                       objColumn.strSelectValue <> "" Then
                        blnAllMatch = False
                    End If
                End If
            End If
        Next objValue
        ' In must-match-all mode a single miss hides the marker, even when blnShowAllPoints is
        ' set.
        If objFormSet.blnMustMatchAll Then
            If Not blnAllMatch Then
                blnShowAll = False
            End If
        End If

        If blnShowAll Then
            objResult.blnShowMarker = True
            objResult.objPinColor = objFormSet.GetMarkerPin(strColor)
        Else
            objResult.blnShowMarker = False
        End If
        Return objResult
    End Function

    Public Function CheckFormTrigger(objFormSet As FormSet, objValue As FormValue) As Boolean
        ' Tests one value against its form's column selection; labels without a column never
        ' trigger.
        If objFormSet.dicColumns.ContainsKey(objValue.strLabel) Then
            Dim objColumn = objFormSet.dicColumns(objValue.strLabel)
            Return CheckFilterMatch(objColumn, objValue)
        Else
            Return False
        End If
    End Function

    ' Check if a column and form data value match
    Public Function CheckFilterMatch(objCol As FormColumn, objValue As FormValue) As Boolean
        If objCol.enmType = FormValueType.MultiValue Then
            ' An "(Ignore)" or empty selection never matches a multivalue column.
            If objCol.strSelectValue = Globals.objFormData.strNoMatch Or objCol.strSelectValue = "" Then
                Return False
            End If
            ' Only "=" and "<>" apply to multivalue columns, and the comparison ignores case; any
            ' other operator never matches.
            If (objCol.strSelectOperator = "=" And objCol.strSelectValue = objValue.strValue) Or
               (objCol.strSelectOperator = "<>" And objCol.strSelectValue <> objValue.strValue) Then
                Return True
            Else
                Return False
            End If
        Else
            If objCol.enmType = FormValueType.Number Then
                ' Both the selection and the reported value must be numeric; otherwise there is no
                ' match.
                Dim strSelectValue As String = objCol.strSelectValue.Trim
                Dim strReportValue As String = objValue.strValue.Trim
                If strSelectValue = Globals.objFormData.strNoMatch Or objCol.strSelectValue = "" Or
                    Globals.CheckNumeric(strSelectValue) = False Or Globals.CheckNumeric(strReportValue) = False Then
                    Return False
                End If

                Try
                    Dim dblSelectValue As Double = Globals.ConvertStringToDouble(strSelectValue, "CheckFilterMatch SelectValue")
                    Dim dblReportValue As Double = Globals.ConvertStringToDouble(strReportValue, "CheckFilterMatch ReportValue")
                    Dim blnMatch As Boolean = False
                    ' The reported value is compared against the selection: with ">=" and 5, a
                    ' value of "7.5" matches and "3" does not.
                    Select Case objCol.strSelectOperator
                        Case "<"
                            If dblReportValue < dblSelectValue Then blnMatch = True
                        Case "<="
                            If dblReportValue <= dblSelectValue Then blnMatch = True
                        Case "="
                            If dblReportValue = dblSelectValue Then blnMatch = True
                        Case "<>"
                            If dblReportValue <> dblSelectValue Then blnMatch = True
                        Case ">="
                            If dblReportValue >= dblSelectValue Then blnMatch = True
                        Case ">"
                            If dblReportValue > dblSelectValue Then blnMatch = True
                    End Select
                    If blnMatch Then Return True
                Catch ex As Exception
                    'return false below
                End Try
            Else
                ' Both sides are uppercased so the substring test ignores case. The uppercased
                ' selection still equals "(Ignore)" below because = ignores case here.
                Dim strSelectValue As String = objCol.strSelectValue.Trim.ToUpper
                Dim strReportValue As String = objValue.strValue.Trim.ToUpper
                If strSelectValue = Globals.objFormData.strNoMatch Or objCol.strSelectValue = "" Then
                    Return False
                End If
                ' The selection holds comma-separated terms, and any one term found inside the
                ' value is a match: "fire, smoke" matches "Smoke seen".
                Dim aryValues() As String = strSelectValue.Split(","c)
                Dim blnResult As Boolean = False
                For Each strOne In aryValues
                    If strOne.Trim <> "" Then
                        If strReportValue.Contains(strOne.Trim) Then
                            blnResult = True
                            Exit For
                        End If
                    End If
                Next strOne
                ' With the inverting operator the result flips, so the same example would not
                ' match.
                If objCol.strSelectOperator = strNoMatchTextFilter Then
                    blnResult = Not blnResult
                End If
                Return blnResult
            End If
        End If
        Return False
    End Function

    ' Get the data for mapping from a form set
    ' blnLimitDate says to limit reports to the date and hours defined
    ' blnCheckPosition says to eliminate reports out of the proximity time window
    Public Function GetMappingRecords(objFormSet As FormSet, Optional blnLimitDate As Boolean = True,
                                      Optional blnCheckPosition As Boolean = True) As List(Of FormRecord)
        ' Returns the records to draw, newest first, optionally limited by the date window and
        ' reduced to one report per sender per spot.
        Dim objFormMap As List(Of FormRecord) = New List(Of FormRecord)

        ' first select only the ones that we need to show on the map
        SyncLock Globals.objFormDataLock
            For Each objForm In objFormSet.lstRecords
                Dim blnOK As Boolean = True
                ' The date test repeats the rules of CheckFormDataSelected so it can be skipped
                ' when blnLimitDate is False.
                If blnLimitDate Then
                    Select Case objFormSet.enmDateLimit
                        Case FormMapRangeType.HoursOld
                            Dim dblSpan As Double = (DateTime.UtcNow - objForm.dttDate).TotalHours
                            If dblSpan > objFormSet.intDisplayHours And objFormSet.intDisplayHours <> 0 Then
                                blnOK = False
                            End If
                        Case FormMapRangeType.DateRange
                            If objFormSet.blnLimitStartDateMap Then
                                If objForm.dttDate < objFormSet.dttStartDateMap Then
                                    blnOK = False
                                End If
                            End If
                            If objFormSet.blnLimitEndDateMap Then
                                If objForm.dttDate > objFormSet.dttEndDateMap Then
                                    blnOK = False
                                End If
                            End If
                    End Select
                End If
                ' Records without a position are dropped only when the proximity check is
                ' requested and enabled globally.
                If blnCheckPosition And Globals.blnCheckReportsProximity Then
                    If objForm.dblLatitude = 0 Or objForm.dblLongitude = 0 Then
                        blnOK = False
                    End If
                End If
                If blnOK Then
                    objFormMap.Add(objForm)
                End If
            Next objForm
            ' Taking the records counts as consuming the new-records signal, so the map will not
            ' redraw again until more arrive.
            objFormSet.blnNewRecords = False
        End SyncLock

        ' Sorting newest first means the proximity pass below keeps each sender's most recent
        ' report at a spot.
        objFormMap.Sort(Function(x, y) y.dttDate.CompareTo(x.dttDate))

        ' Next make a list of the ones that we are going to keep
        Dim objWork1 As Globals.LatitudeLongitude = New Globals.LatitudeLongitude(True)
        Dim objWork2 As Globals.LatitudeLongitude = New Globals.LatitudeLongitude(True)
        Dim objKeep As List(Of FormRecord) = New List(Of FormRecord)
        ' A record is dropped when a kept record from the same sender (ignoring case) is
        ' coincident, so repeated reports from one place collapse to the latest.
        If blnCheckPosition And Globals.blnCheckReportsProximity Then
            For Each objOkForm In objFormMap
                objWork1.dblLatitude = objOkForm.dblLatitude
                objWork1.dblLongitude = objOkForm.dblLongitude
                Dim blnCoincident As Boolean = False
                For Each objKeeping In objKeep
                    If objOkForm.strSender = objKeeping.strSender Then
                        If CoincidentReport(objOkForm, objKeeping) Then
                            blnCoincident = True
                            Exit For
                        End If
                    End If
                Next objKeeping
                If Not blnCoincident Then
                    objKeep.Add(objOkForm)
                End If
            Next objOkForm
        Else
            ' Without proximity checking the date-filtered, sorted list is returned as is.
            objKeep = objFormMap
        End If
        Return objKeep
    End Function

    ' Return True if these two form data records are in the same place
    Public Function CoincidentReport(objForm1 As FormRecord, objForm2 As FormRecord) As Boolean
        ' Distances are in meters: under 100 is the same place, and the 500 limit only decides
        ' whether the exact calculation is worth running.
        Dim dblMinLimit As Double = 100
        Dim dblMaxLimit As Double = 500

        ' Compute this early exit only needed for performance with earth radius and cos() function
        Dim dblWork As Double = Math.Cos(0.008727 * Math.Abs(objForm1.dblLatitude + objForm2.dblLatitude))
        ' 0.008727 is about pi/360, so multiplying the latitude sum gives the mean latitude in
        ' radians, and its cosine shrinks the east-west degree length.
        Dim dblDistNS As Double = 111111 * Math.Abs(objForm1.dblLatitude - objForm2.dblLatitude)
        Dim dblDistEW As Double = 111300 * dblWork * Math.Abs(objForm1.dblLongitude - objForm2.dblLongitude)
        ' For example, 0.0005 degrees of latitude apart is about 56 m north-south, and with no
        ' east-west gap the points are coincident.
        If dblDistNS < dblMinLimit And dblDistEW < dblMinLimit Then
            Return True
        End If
        ' Early exit needed to avoid skamikaze trigonometric calc if stations are miles/100km/1000 km away.
        If dblDistNS > dblMaxLimit Or dblDistEW > dblMaxLimit Then
            ' 0.01 degrees of latitude is about 1111 m, well past 500, so the points are far apart
            ' without further work.
            Return False
        End If

        '  Real range calculation if we aren't sure if the stations are close
        Dim objWork1 As Globals.LatitudeLongitude = New Globals.LatitudeLongitude(True)
        Dim objWork2 As Globals.LatitudeLongitude = New Globals.LatitudeLongitude(True)
        objWork1.dblLatitude = objForm1.dblLatitude
        objWork1.dblLongitude = objForm1.dblLongitude
        objWork2.dblLatitude = objForm2.dblLatitude
        objWork2.dblLongitude = objForm2.dblLongitude
        Dim objRangeBearing As Globals.RangeBearing = Globals.RangeAndBearing(objWork1, objWork2)
        ' The range is in kilometers, so times 1000 gives meters. In the 100-500 m band only an
        ' exact range under 100 m counts as coincident.
        If objRangeBearing.dblRange * 1000 < dblMinLimit Then
            Return True
        Else
            Return False
        End If
    End Function

    ' Set the first message id for each a form in the datetime range formSetStartDateMap to formSetEndDateMap
    Public Sub SetFirstMessageId(objFormSet As FormSet, dttStart As DateTime, dttEnd As DateTime)
        ' Finds, for each sender, the earliest record inside the window, then stamps that record's
        ' message id on every record from the sender, including records outside the window.
        Dim dicFirst As Dictionary(Of String, FormRecord) = New Dictionary(Of String, FormRecord)
        For Each objForm In objFormSet.lstRecords
            If objForm.dttDate >= dttStart And objForm.dttDate <= dttEnd Then
                ' Senders are dictionary keys here, so the grouping is case-sensitive.
                If dicFirst.ContainsKey(objForm.strSender) Then
                    If objForm.dttDate < dicFirst(objForm.strSender).dttDate Then
                        dicFirst(objForm.strSender) = objForm
                    End If
                Else
                    dicFirst.Add(objForm.strSender, objForm)
                End If
            End If
        Next objForm
        ' Senders with no record inside the window keep whatever first id they had before.
        For Each objForm In objFormSet.lstRecords
            If dicFirst.ContainsKey(objForm.strSender) Then
                objForm.strFirstMessageId = dicFirst(objForm.strSender).strMessageId
            End If
        Next objForm
    End Sub


    Public Function IsSkipField(strLabel As String) As Boolean
        ' Labels that CSV and KML write as fixed columns are skipped from the dynamic columns;
        ' this match ignores case.
        For Each strOne In aryStandardFormColumns
            If strOne = strLabel Then
                Return True
            End If
        Next strOne
        ' What3Words, Sender and any "Range " label are also skipped, since range and sender are
        ' written freshly as fixed columns.
        If strLabel = "What3Words" Or strLabel = "Sender" Or strLabel.StartsWith("Range ") Then
            Return True
        End If
        Return False
    End Function

    ' Autogenerate csv file if requested
    Private Sub CheckAutoCSVGenerate(objFormSet As FormSet)
        ' Regeneration happens only when auto CSV is enabled and an output file is configured.
        If Not objFormSet.blnAutoCSV Then
            Return
        End If
        If objFormSet.strCSVFile = "" Then
            Return
        End If
        ' The first change starts a writer thread due in 5 seconds; each further change pushes the
        ' due time out again, so a burst of changes gives one write about 5 seconds after the
        ' last.
        If objFormSet.dttAutoCSVPending = Nothing Then
            objFormSet.dttAutoCSVPending = DateTime.UtcNow.AddSeconds(5)        ' Write the file in 5 seconds
            Dim objThread As Threading.Thread
            objThread = New Threading.Thread(AddressOf CSVThread)
            objThread.Start(objFormSet)
        Else
            objFormSet.dttAutoCSVPending = DateTime.UtcNow.AddSeconds(5)        ' Push write out another 5 seconds
        End If
    End Sub

    ' Thread to wait for 5 seconds after no new database transactions and then write the CSV file
    Private Sub CSVThread(objParam As Object)
        ' Runs on the thread started by CheckAutoCSVGenerate, with the FormSet passed as the
        ' thread argument.
        Dim objFormSet As FormSet = CType(objParam, FormSet)
        If objFormSet Is Nothing Then
            Return
        End If
        If objFormSet.strCSVFile = "" Then
            Return
        End If
        ' The wait polls every half second because the due time can move later while it sleeps.
        While objFormSet.dttAutoCSVPending > DateTime.UtcNow
            Threading.Thread.Sleep(500)
        End While
        Dim strResult As String = ""
        Dim intNumRec As Integer = 0
        ' objFileSync keeps the CSV and KML writers of one set from running at the same time;
        ' clearing the due time lets the next change start a new thread.
        SyncLock objFormSet.objFileSync
            objFormSet.dttAutoCSVPending = Nothing
            ' Up to five attempts, sleeping 2, 4, 6, 8 and 10 seconds after each failure, ride out
            ' a file held open elsewhere.
            For intTries As Integer = 1 To 5
                strResult = GenerateCSVFile(objFormSet, intNumRec)
                If strResult = "" Then
                    Return
                End If
                Threading.Thread.Sleep(intTries * 2000)
            Next intTries
        End SyncLock
        ' This is reached only after all five attempts failed, and it reports the last error.
        Globals.Exceptions("[CSVThread] Error creating csv file " + objFormSet.strCSVFile + " : " + strResult, True)
    End Sub

    ' write a CSV file
    Public Function GenerateCSVFile(objFormSet As FormSet, ByRef intNumRec As Integer) As String
        ' Writes the CSV for the configured date window and returns "" or an error; intNumRec
        ' returns the number of data rows written.
        intNumRec = 0
        If objFormSet.strCSVFile = "" Then
            Return "Missing CSV file specification for form " + objFormSet.strFormName
        End If
        ' The columns are ensured first, since both the header and every row iterate them in the
        ' same order.
        Globals.objFormData.SetupColumns(objFormSet)

        ' Set start and end limits
        Dim dttStart As DateTime
        ' Each window end applies only when its flag is set, converted to UTC when the form uses
        ' UTC times; otherwise the window is open on that side.
        If objFormSet.blnLimitStartDate Then
            dttStart = objFormSet.dttStartDate
            If objFormSet.blnUTCtime Then
                dttStart = dttStart.ToUniversalTime
            End If
        Else
            dttStart = DateTime.MinValue
        End If
        Dim dttEnd As DateTime
        If objFormSet.blnLimitEndDate Then
            dttEnd = objFormSet.dttEndDate
            If objFormSet.blnUTCtime Then
                dttEnd = dttEnd.ToUniversalTime
            End If
        Else
            dttEnd = DateTime.MaxValue
        End If
        ' First report ids are filled for the same window before rows are written, so the First
        ' Report ID column is current.
        SetFirstMessageId(objFormSet, dttStart, dttEnd)

        ' First generate a header
        Dim sbOutput As StringBuilder = New StringBuilder
        GenerateColumnHeaders(sbOutput, objFormSet)

        SyncLock Globals.objFormDataLock         ' Move out if performance becomes a problem
            For Each objMessage In objFormSet.lstRecords
                ' Both ends of the window are inclusive.
                If objMessage.dttDate >= dttStart And objMessage.dttDate <= dttEnd Then
                    ' With CSV filtering on, only records whose marker CheckFormDataSelected would
                    ' show are written.
                    If objFormSet.blnFilterCSV Then
                        Dim objMarker As MarkerState = Globals.objFormData.CheckFormDataSelected(objMessage, objFormSet)
                        If Not objMarker.blnShowMarker Then
                            Continue For
                        End If
                    End If
                    GenerateCSVLine(sbOutput, objFormSet, objMessage)
                    intNumRec += 1
                End If
            Next objMessage
        End SyncLock

        Try
            ' The output file is overwritten whole; the exception text becomes the returned
            ' message.
            File.WriteAllText(objFormSet.strCSVFile, sbOutput.ToString)
        Catch ex As Exception
            Return "Error generating CSV file " + objFormSet.strCSVFile + " for form " + objFormSet.strFormName +
                       ": " + Err.Description
        End Try
        Return ""
    End Function

    Private Sub GenerateColumnHeaders(sbOutput As StringBuilder, objFormSet As FormSet)
        ' Eleven fixed columns come first, each followed by the delimiter; GenerateCSVLine must
        ' write its values in this same order.
        sbOutput.Append("Message ID" + objFormSet.strDelimChar)
        sbOutput.Append("First Report ID" + objFormSet.strDelimChar)
        sbOutput.Append("Subject" + objFormSet.strDelimChar)
        sbOutput.Append("From" + objFormSet.strDelimChar)
        sbOutput.Append("Date-Time" + objFormSet.strDelimChar)
        sbOutput.Append("Latitude" + objFormSet.strDelimChar)
        sbOutput.Append("Longitude" + objFormSet.strDelimChar)
        sbOutput.Append("Location source" + objFormSet.strDelimChar)
        sbOutput.Append("MGRS" + objFormSet.strDelimChar)
        If Globals.blnDistanceMiles Then
            sbOutput.Append("Range (mi)" + objFormSet.strDelimChar)
        Else
            sbOutput.Append("Range (km)" + objFormSet.strDelimChar)
        End If
        sbOutput.Append("Bearing" + objFormSet.strDelimChar)
        ' Dynamic columns follow in sorted label order, with skipped labels left out to match
        ' GenerateCSVLine.
        For Each strColumn In objFormSet.dicColumns
            Dim objColumn As FormColumn = strColumn.Value
            If Globals.objFormData.IsSkipField(objColumn.strName) = False Then
                sbOutput.Append(QuoteIfNeeded(objFormSet, objColumn.strName) + objFormSet.strDelimChar)
            End If
        Next strColumn
        sbOutput.AppendLine()
    End Sub

    Private Sub GenerateCSVLine(sbOutput As StringBuilder, objFormSet As FormSet, objForm As FormRecord)
        ' Each row mirrors GenerateColumnHeaders field for field and, like the header, ends with a
        ' delimiter.
        sbOutput.Append(objForm.strMessageId + objFormSet.strDelimChar)
        sbOutput.Append(objForm.strFirstMessageId + objFormSet.strDelimChar)
        sbOutput.Append(QuoteIfNeeded(objFormSet, objForm.strSubject) + objFormSet.strDelimChar)
        sbOutput.Append(objForm.strSender + objFormSet.strDelimChar)
        sbOutput.Append(QuoteIfNeeded(objFormSet,
                                      Globals.FormatCSVDate(objFormSet.strDateFormat, objFormSet.blnUTCtime,
                                                            objForm.dttDate, True)) + objFormSet.strDelimChar)
        ' A zero coordinate is written as an empty cell rather than "0.000000".
        If objForm.dblLatitude <> 0 Then
            sbOutput.Append(QuoteIfNeeded(objFormSet, objForm.dblLatitude.ToString("F6")) + objFormSet.strDelimChar)
        Else
            sbOutput.Append(objFormSet.strDelimChar)
        End If
        If objForm.dblLongitude <> 0 Then
            sbOutput.Append(QuoteIfNeeded(objFormSet, objForm.dblLongitude.ToString("F6")) + objFormSet.strDelimChar)
        Else
            sbOutput.Append(objFormSet.strDelimChar)
        End If
        If objForm.strLocSource <> "" Then
            sbOutput.Append(QuoteIfNeeded(objFormSet, objForm.strLocSource) + objFormSet.strDelimChar)
        Else
            sbOutput.Append(objFormSet.strDelimChar)
        End If
        sbOutput.Append(objForm.strMGRS + objFormSet.strDelimChar)
        ' Range and bearing need both coordinates; otherwise two empty cells keep the columns
        ' aligned.
        If objForm.dblLatitude <> 0 And objForm.dblLongitude <> 0 Then
            Dim objRangeBearing As Globals.RangeBearing = Nothing
            objRangeBearing = FormRangeBearing(objForm)
            sbOutput.Append(QuoteIfNeeded(objFormSet, objRangeBearing.dblRange.ToString("F1")) + objFormSet.strDelimChar)
            ' The bearing is padded to three digits, so 45 degrees becomes "045".
            sbOutput.Append(Format(objRangeBearing.intBearing, "000") + objFormSet.strDelimChar)
        Else
            sbOutput.Append(objFormSet.strDelimChar + objFormSet.strDelimChar)
        End If
        ' Now the rest of the values, in column order
        Dim dicValues As Dictionary(Of String, FormValue) = New Dictionary(Of String, FormValue)
        ' Values are indexed by label for column lookup; the first of any duplicate labels wins.
        For Each objOneValue In objForm.lstValues
            If Globals.objFormData.aryStandardFormColumns.Contains(objOneValue.strLabel) Then
                Continue For        ' Already handled those
            End If
            If dicValues.ContainsKey(objOneValue.strLabel) Then
                Continue For        ' Keep the first of duplicate labels
            Else
                dicValues.Add(objOneValue.strLabel, objOneValue)
            End If
        Next objOneValue
        ' Walking the columns rather than the values keeps every row aligned with the header and
        ' leaves an empty cell where a record lacks a column.
        For Each strColumn In objFormSet.dicColumns
            Dim objColumn As FormColumn = strColumn.Value
            If Globals.objFormData.IsSkipField(objColumn.strName) = False Then
                If dicValues.ContainsKey(objColumn.strName) Then
                    Dim objOneValue As FormValue = dicValues(objColumn.strName)
                    sbOutput.Append(QuoteIfNeeded(objFormSet, objOneValue.strValue) + objFormSet.strDelimChar)
                Else
                    sbOutput.Append(objFormSet.strDelimChar)
                End If
            End If
        Next strColumn
        sbOutput.AppendLine()
    End Sub

    ' Autogenerate KML file if requested
    Private Sub CheckAutoKMLGenerate(objFormSet As FormSet)
        ' Same delayed-write scheme as CheckAutoCSVGenerate, using the KML due time and file.
        If Not objFormSet.blnAutoKML Then
            Return
        End If
        If objFormSet.strKMLFile = "" Then
            Return
        End If
        If objFormSet.dttAutoKMLPending = Nothing Then
            objFormSet.dttAutoKMLPending = DateTime.UtcNow.AddSeconds(5)        ' Write the file in 5 seconds
            Dim objThread As Threading.Thread
            objThread = New Threading.Thread(AddressOf KMLThread)
            objThread.Start(objFormSet)
        Else
            objFormSet.dttAutoKMLPending = DateTime.UtcNow.AddSeconds(5)        ' Push write out another 5 seconds
        End If
    End Sub

    ' Thread to wait for 5 seconds after no new database transactions and then write the KML file
    Private Sub KMLThread(objParam As Object)
        ' Mirrors CSVThread: waits until the due time passes, then retries GenerateKMLFile up to
        ' five times under the same objFileSync lock.
        Dim objFormSet As FormSet = CType(objParam, FormSet)
        If objFormSet Is Nothing Then
            Return
        End If
        If objFormSet.strKMLFile = "" Then
            Return
        End If
        While objFormSet.dttAutoKMLPending > DateTime.UtcNow
            Threading.Thread.Sleep(500)
        End While
        Dim strResult As String = ""
        Dim intNumRec As Integer = 0
        SyncLock objFormSet.objFileSync
            objFormSet.dttAutoKMLPending = Nothing
            For intTries As Integer = 1 To 5
                strResult = GenerateKMLFile(objFormSet, intNumRec)
                If strResult = "" Then
                    Return
                End If
                Threading.Thread.Sleep(intTries * 2000)
            Next intTries
        End SyncLock
        Globals.Exceptions("[KMLThread] Error creating kml file " + objFormSet.strKMLFile + " : " + strResult, True)
    End Sub

    ' write KML file
    Public Function GenerateKMLFile(objFormSet As FormSet, ByRef intNumRec As Integer) As String
        ' Writes a KML document with one placemark per record in the window; unlike the CSV path
        ' it does not refresh first report ids.
        intNumRec = 0
        If objFormSet.strKMLFile = "" Then
            Return "Missing KML file specification for form " + objFormSet.strFormName
        End If
        Globals.objFormData.SetupColumns(objFormSet)

        ' Set start and end limits
        Dim dttStart As DateTime
        If objFormSet.blnLimitStartDate Then
            dttStart = objFormSet.dttStartDate
            If objFormSet.blnUTCtime Then
                dttStart = dttStart.ToUniversalTime
            End If
        Else
            dttStart = DateTime.MinValue
        End If
        Dim dttEnd As DateTime
        If objFormSet.blnLimitEndDate Then
            dttEnd = objFormSet.dttEndDate
            If objFormSet.blnUTCtime Then
                dttEnd = dttEnd.ToUniversalTime
            End If
        Else
            dttEnd = DateTime.MaxValue
        End If

        ' First generate the schema
        Dim sbOutput As StringBuilder = New StringBuilder
        sbOutput.Append(GenerateKMLSchema(objFormSet))
        ' The folder name is the lowercased form name with underscores for spaces, the same name
        ' used for the schema id that placemarks refer to.
        sbOutput.AppendLine("<Folder><name>" + objFormSet.strFormName.ToLower.Replace(" ", "_") + "</name>")

        ' Next add the placemarks
        SyncLock Globals.objFormDataLock         ' Move out if performance becomes a problem
            ' The window and filter rules match GenerateCSVFile, using the KML filter flag.
            For Each objMessage In objFormSet.lstRecords
                If objMessage.dttDate >= dttStart And objMessage.dttDate <= dttEnd Then
                    If objFormSet.blnFilterKML Then
                        Dim objMarker As MarkerState = Globals.objFormData.CheckFormDataSelected(objMessage, objFormSet)
                        If Not objMarker.blnShowMarker Then
                            Continue For
                        End If
                    End If
                    GenerateKMLEntry(sbOutput, objFormSet, objMessage)
                    intNumRec += 1
                End If
            Next objMessage
        End SyncLock
        sbOutput.AppendLine("</Folder>")
        ' The closing tags pair with the Document and kml elements opened by GenerateKMLSchema.
        sbOutput.AppendLine("</Document></kml>")

        Try
            File.WriteAllText(objFormSet.strKMLFile, sbOutput.ToString)
        Catch ex As Exception
            Return "Error generating KML file " + objFormSet.strKMLFile + " for form " + objFormSet.strFormName +
                       ": " + Err.Description
        End Try
        Return ""
    End Function

    Private Sub GenerateKMLEntry(sbKml As StringBuilder, objFormSet As FormSet, objForm As FormRecord)
        ' Each placemark's data fields follow the schema order from GenerateKMLSchema: fixed
        ' fields first, then dynamic columns.
        sbKml.AppendLine("  <Placemark>")
        sbKml.AppendLine("" + vbTab + "<ExtendedData><SchemaData schemaUrl=" + Chr(34) +
                         "#" + objFormSet.strFormName.ToLower.Replace(" ", "_") + Chr(34) + " >")
        sbKml.AppendLine("" + vbTab + vbTab + "<SimpleData name=" + Chr(34) + "Message ID" + Chr(34) + ">" +
                         objForm.strMessageId + "</SimpleData>")
        sbKml.AppendLine("" + vbTab + vbTab + "<SimpleData name=" + Chr(34) + "Subject" + Chr(34) + ">" +
                         Globals.CleanArg(objForm.strSubject) + "</SimpleData>")
        sbKml.AppendLine("" + vbTab + vbTab + "<SimpleData name=" + Chr(34) + "From" + Chr(34) + ">" +
                             Globals.CleanArg(objForm.strSender) + "</SimpleData>")
        sbKml.AppendLine("" + vbTab + vbTab + "<SimpleData name=" + Chr(34) + "Date-Time" + Chr(34) + ">" +
                         KMLTimeStamp(objForm.dttDate) + "</SimpleData>")
        sbKml.AppendLine("" + vbTab + vbTab + "<SimpleData name=" + Chr(34) + "Latitude" + Chr(34) + ">" +
                         objForm.dblLatitude.ToString("F6") +
                         "</SimpleData>")
        sbKml.AppendLine("" + vbTab + vbTab + "<SimpleData name=" + Chr(34) + "Longitude" + Chr(34) + ">" +
                         objForm.dblLongitude.ToString("F6") + "</SimpleData>")
        sbKml.AppendLine("" + vbTab + vbTab + "<SimpleData name=" + Chr(34) + "Location source" + Chr(34) + ">" +
                         objForm.strLocSource + "</SimpleData>")
        sbKml.AppendLine("" + vbTab + vbTab + "<SimpleData name=" + Chr(34) + "MGRS" + Chr(34) + ">" +
                             objForm.strMGRS + "</SimpleData>")
        Dim objRangeBearing As Globals.RangeBearing = Nothing
        ' Range and bearing are computed for every record here, including records with a zero
        ' coordinate.
        objRangeBearing = FormRangeBearing(objForm)
        If Globals.blnDistanceMiles Then
            sbKml.AppendLine("" + vbTab + vbTab + "<SimpleData name=" + Chr(34) + "Range (mi)" + Chr(34) +
                             ">" + objRangeBearing.dblRange.ToString("F1") + "</SimpleData>")
        Else
            sbKml.AppendLine("" + vbTab + vbTab + "<SimpleData name=" + Chr(34) + "Range (km)" + Chr(34) +
                             ">" + objRangeBearing.dblRange.ToString("F1") + "</SimpleData>")
        End If
        sbKml.AppendLine("" + vbTab + vbTab + "<SimpleData name=" + Chr(34) + "Bearing" + Chr(34) +
                         ">" +
                         Format(objRangeBearing.intBearing, "000") + "</SimpleData>")
        ' As in GenerateCSVLine, the first of duplicate labels wins, and standard labels are left
        ' to the fixed fields above.
        Dim dicValues As Dictionary(Of String, FormValue) = New Dictionary(Of String, FormValue)
        For Each objOneValue In objForm.lstValues
            If Globals.objFormData.aryStandardFormColumns.Contains(objOneValue.strLabel) Then
                Continue For        ' Already handled those
            End If
            If dicValues.ContainsKey(objOneValue.strLabel) Then
                Continue For        ' Keep the first of duplicate labels
            Else
                dicValues.Add(objOneValue.strLabel, objOneValue)
            End If
        Next objOneValue
        For Each strColumn In objFormSet.dicColumns
            Dim objColumn As FormColumn = strColumn.Value
            If Globals.objFormData.IsSkipField(objColumn.strName) = False Then
                If dicValues.ContainsKey(objColumn.strName) Then
                    Dim objOneValue As FormValue = dicValues(objColumn.strName)
                    sbKml.AppendLine("" + vbTab + vbTab + "<SimpleData name=" + Chr(34) + Globals.CleanArg(objColumn.strName) +
                                     Chr(34) +
                                     ">" + Globals.CleanArg(objOneValue.strValue) + "</SimpleData>")
                Else
                    sbKml.AppendLine("" + vbTab + vbTab + "<SimpleData name=" + Chr(34) + Globals.CleanArg(objColumn.strName) +
                                     Chr(34) + "></SimpleData>")
                End If
            End If
        Next strColumn
        sbKml.AppendLine("" + vbTab + "</SchemaData></ExtendedData>")
        ' KML expects longitude before latitude in the coordinates element.
        sbKml.AppendLine("    <Point><coordinates>" + objForm.dblLongitude.ToString("F6") + "," +
                         objForm.dblLatitude.ToString("F6") +
                         "</coordinates></Point>")
        ' KMLTimeStamp is used both as a data field and as the placemark time, so time-aware
        ' viewers can animate the records.
        sbKml.AppendLine("    <TimeStamp><When>" + KMLTimeStamp(objForm.dttDate) + "</When></TimeStamp>")
        sbKml.AppendLine("  </Placemark>")
    End Sub

    Private Function GenerateKMLSchema(objFormSet As FormSet) As String
        Dim sb As StringBuilder = New StringBuilder
        ' The schema header opens the kml and Document elements that GenerateKMLFile closes after
        ' the folder.
        sb.AppendLine("<?xml version=" + Chr(34) + "1.0" + Chr(34) + " encoding=" + Chr(34) + "utf-8" + Chr(34) +
                      " ?>")
        sb.AppendLine("<kml xmlns=" + Chr(34) + "http://www.opengis.net/kml/2.2" + Chr(34) + ">")
        sb.AppendLine("<Document id=" + Chr(34) + "root_doc" + Chr(34) + ">")
        sb.AppendLine("<Schema name=" + Chr(34) + objFormSet.strFormName.ToLower.Replace(" ", "_") + Chr(34) + " id=" +
                      Chr(34) +
                      objFormSet.strFormName.ToLower.Replace(" ", "_") + Chr(34) + ">")
        sb.AppendLine("" + vbTab + "<SimpleField name=" + Chr(34) + "Message ID" + Chr(34) + " type=" + Chr(34) +
                      "string" +
                      Chr(34) + "></SimpleField>")
        sb.AppendLine("" + vbTab + "<SimpleField name=" + Chr(34) + "Subject" + Chr(34) + " type=" + Chr(34) + "string" +
                      Chr(34) + "></SimpleField>")
        sb.AppendLine("" + vbTab + "<SimpleField name=" + Chr(34) + "From" + Chr(34) + " type=" + Chr(34) + "string" +
                      Chr(34) + "></SimpleField>")
        sb.AppendLine("" + vbTab + "<SimpleField name=" + Chr(34) + "Date-Time" + Chr(34) + " type=" + Chr(34) + "string" +
                      Chr(34) + "></SimpleField>")
        sb.AppendLine("" + vbTab + "<SimpleField name=" + Chr(34) + "Latitude" + Chr(34) + " type=" + Chr(34) + "float" +
                      Chr(34) + "></SimpleField>")
        sb.AppendLine("" + vbTab + "<SimpleField name=" + Chr(34) + "Longitude" + Chr(34) + " type=" + Chr(34) + "float" +
                      Chr(34) + "></SimpleField>")
        sb.AppendLine("" + vbTab + "<SimpleField name=" + Chr(34) + "Location source" + Chr(34) + " type=" + Chr(34) +
                      "string" +
                      Chr(34) + "></SimpleField>")
        sb.AppendLine("" + vbTab + "<SimpleField name=" + Chr(34) + "MGRS" + Chr(34) + " type=" + Chr(34) + "string" +
                          Chr(34) + "></SimpleField>")
        If Globals.blnDistanceMiles Then
            sb.AppendLine("" + vbTab + "<SimpleField name=" + Chr(34) + "Range (mi)" + Chr(34) + " type=" + Chr(34) +
                          "float" +
                          Chr(34) + "></SimpleField>")
        Else
            sb.AppendLine("" + vbTab + "<SimpleField name=" + Chr(34) + "Range (km)" + Chr(34) + " type=" + Chr(34) +
                          "float" +
                          Chr(34) + "></SimpleField>")
        End If
        sb.AppendLine("" + vbTab + "<SimpleField name=" + Chr(34) + "Bearing" + Chr(34) + " type=" + Chr(34) + "int" +
                      Chr(34) + "></SimpleField>")
        ' Number columns are declared float and all others string, and skipped labels are left out
        ' to match GenerateKMLEntry.
        For Each strColumn In objFormSet.dicColumns
            Dim objColumn As FormColumn = strColumn.Value
            If Globals.objFormData.IsSkipField(objColumn.strName) = False Then
                Dim strType As String = "string"
                If objColumn.enmType = FormValueType.Number Then
                    strType = "float"
                End If
                sb.AppendLine("" + vbTab + "<SimpleField name=" + Chr(34) + Globals.CleanArg(objColumn.strName) + Chr(34) +
                              " type=" + Chr(34) + strType + Chr(34) + "></SimpleField>")
            End If
        Next strColumn
        sb.AppendLine("</Schema>")
        Return sb.ToString
    End Function

    Private Function KMLTimeStamp(dttTime As DateTime) As String
        ' The "T" and "Z" are copied literally, and the value is written as stored without any
        ' time-zone conversion.
        Return dttTime.ToString("yyyy-MM-ddTHH:mm:ssZ")
    End Function

    ' Clipboard/file export
    Public Function ExportData(objFormSet As FormSet, ByRef intNumRec As Integer) As String
        ' An export needs an existing data file for the form; otherwise a message is returned and
        ' nothing is written.
        If Not File.Exists(FormDataPath(objFormSet.strFormName + ".txt")) Then
            Return "There is no stored data for this form"
        End If
        intNumRec = 0
        Globals.objFormData.SetupColumns(objFormSet)
        ' Set start and end limits
        Dim dttStart As DateTime
        ' Exports use their own date window, separate from the CSV and KML one.
        If objFormSet.blnLimitStartDateExport Then
            dttStart = objFormSet.dttStartDateExport
            If objFormSet.blnUTCtime Then
                dttStart = dttStart.ToUniversalTime
            End If
        Else
            dttStart = DateTime.MinValue
        End If
        Dim dttEnd As DateTime
        If objFormSet.blnLimitEndDateExport Then
            dttEnd = objFormSet.dttEndDateExport
            If objFormSet.blnUTCtime Then
                dttEnd = dttEnd.ToUniversalTime
            End If
        Else
            dttEnd = DateTime.MaxValue
        End If
        SetFirstMessageId(objFormSet, dttStart, dttEnd)

        Dim sbOutput As StringBuilder = New StringBuilder
        SyncLock Globals.objFormDataLock         ' Move out if performance becomes a problem
            For Each objMessage In objFormSet.lstRecords
                If objMessage.dttDate >= dttStart And objMessage.dttDate <= dttEnd Then
                    If objFormSet.blnFilterExport Then
                        Dim objMarker As MarkerState = Globals.objFormData.CheckFormDataSelected(objMessage, objFormSet)
                        If Not objMarker.blnShowMarker Then
                            Continue For
                        End If
                    End If
                    ' Lines use the stored record format, so MergeFormRecords can read an export
                    ' back into another form set.
                    sbOutput.AppendLine(MakeFormDataFileRecord(objMessage))
                    intNumRec += 1
                End If
            Next objMessage
        End SyncLock

        Try
            ' The export file is overwritten whole; any failure returns a message naming the file
            ' and form.
            File.WriteAllText(objFormSet.strExportFile, sbOutput.ToString)
        Catch ex As Exception
            Return "Error generating export file " + objFormSet.strExportFile + " for form " + objFormSet.strFormName +
                       ": " + Err.Description
        End Try
        Return ""
    End Function


    ' Get range and bearing of a form data record
    Private Function FormRangeBearing(objForm As FormRecord) As Globals.RangeBearing
        ' Range is from this station's current position, converted to miles when configured; the
        ' bearing is not changed.
        Dim objOurPosition As Globals.LatitudeLongitude = Globals.GetOurPosition()
        Dim objReportPos As Globals.LatitudeLongitude = New Globals.LatitudeLongitude(True)
        objReportPos.dblLatitude = objForm.dblLatitude
        objReportPos.dblLongitude = objForm.dblLongitude
        Dim objResult As Globals.RangeBearing = Globals.RangeAndBearing(objOurPosition, objReportPos)
        If Globals.blnDistanceMiles Then
            objResult.dblRange *= Globals.dblKmToMiles
        End If
        Return objResult
    End Function


    ' Quote text if needeed before CSV export
    Private Function QuoteIfNeeded(objFormSet As FormSet, strInput As String) As String
        ' Only values holding the delimiter or a double quote get quoted; others, including
        ' leading or trailing spaces, pass through unchanged.
        If strInput.Contains(objFormSet.strDelimChar) Or strInput.Contains(Chr(34)) Then
            Return QuoteText(strInput)
        Else
            Return strInput
        End If
    End Function

    Private Function QuoteText(strInput As String) As String
        ' Quoting trims the value, doubles each embedded quote and wraps the result in quotes, so
        ' He said "hi" becomes "He said ""hi""".
        strInput = strInput.Trim
        Dim strWork As String
        If strInput.Contains(Chr(34)) Then
            Dim strOutput As String = ""
            For Each strOne In strInput
                If strOne = Chr(34) Then
                    strOutput = strOutput + Chr(34)
                End If
                strOutput = strOutput + strOne
            Next strOne
            strWork = strOutput
        Else
            strWork = strInput
        End If
        Return Chr(34) + strWork + Chr(34)
    End Function

End Class
