Option Compare Text

Imports System.IO

''' <summary>
''' Holds everything kept for one form type: its received records with their duplicate indexes, its
''' column and filter definitions, and the display, map and export settings loaded from the form's
''' own INI file. Code that adds or resets records goes through objFileSync, so the list and both
''' indexes change together.
''' </summary>
Public Class FormSet
    Public strFormName As String
    Public lstRecords As List(Of FormRecord)
    ''' <summary>
    ''' Holds two keys per accepted record, sender plus formatted date and position plus formatted
    ''' date, so one lookup table catches both kinds of duplicate.
    ''' </summary>
    Private dicRecordID As Dictionary(Of String, FormRecord)
    ''' <summary>
    ''' Keyed by message ID, so a message seen before is rejected whatever it contains.
    ''' </summary>
    Private dicMessageID As Dictionary(Of String, FormRecord)
    Public dicColumns As SortedDictionary(Of String, FormColumn) = Nothing
    Public lstFilterSet As List(Of FilterSet)
    Public strCurrentFilter As String = ""
    Public intDisplayHours As Integer = 0 'Number of hours to display - 0 = show all
    Public blnEnableMapFilters As Boolean = True
    Public blnMustMatchAll As Boolean = False 'True if all filter criteria must match or if any can match
    Public strCSVFile As String = "" 'Name of file to create CSV data
    Public strKMLFile As String = "" 'Name of file to create KML data
    Public strExportFile As String = "" 'Name of file to create Export data
    Public blnAutoCSV As Boolean = False 'Flag indicating CSV file should automatically be generated
    Public blnAutoKML As Boolean = False 'Flag indicating KML file should automatically be generated
    Public blnLimitStartDate As Boolean = False 'Flag indicating there is a start date limit
    Public dttStartDate As New DateTime 'The date to start appending data from
    Public blnLimitEndDate As Boolean = False 'Flag indicating there is an end date limit
    Public dttEndDate As New DateTime 'The date to stop appending data at
    Public blnLimitStartDateExport As Boolean = False 'Flag indicating there is an export start date limit
    Public dttStartDateExport As New DateTime 'The date to start appending data from
    Public blnLimitEndDateExport As Boolean = False 'Flag indicating there is an end export date limit
    Public dttEndDateExport As New DateTime 'The date to stop appending data at
    Public strColDelim As String 'How to separate Columns (Tab or Comma)
    ''' <summary>
    ''' Set only by OpenIniFile, so it stays Nothing until the settings file has been opened.
    ''' </summary>
    Public strDelimChar As String 'Actual delimiter character
    Public strDefaultColor As String = "Blue" 'Default color for markers
    Public strMultiColor As String = "White" 'Color when multiple markers are co-located
    Public strHomeColor As String = "Green"
    Public blnShowAllPoints As Boolean = True
    Public blnFilterTextFields As Boolean = False
    Public blnFilterSummary As Boolean = False
    Public blnFilterCSV As Boolean = False
    Public blnFilterKML As Boolean = False
    Public blnFilterExport As Boolean = False
    Public strDateFormat As String = "mm/dd/yy"
    Public blnUTCtime As Boolean = False
    Public blnSingleMessage As Boolean = False 'Single or Multiple Message display in Summary tab
    Public objIniFile As INIFile = Nothing
    Public blnNewRecords As Boolean = False 'Flag for new/changed Records
    Public blnNeedColUpdate As Boolean = True
    ''' <summary>
    ''' Lock object shared by AddFormRecord and ResetFormRecords, so the list and both indexes are
    ''' never seen half-updated by code that takes the same lock.
    ''' </summary>
    Public objFileSync As Object
    ''' <summary>
    ''' Assigning Nothing to a Date gives DateTime.MinValue rather than a null value, so "no pending
    ''' time" is that minimum date.
    ''' </summary>
    Public dttAutoCSVPending As Date = Nothing
    Public dttAutoKMLPending As Date = Nothing
    Public enmDateLimit As FormMapRangeType = FormMapRangeType.None
    Public dttStartDateMap, dttEndDateMap As DateTime
    Public blnLimitStartDateMap As Boolean = False
    Public blnLimitEndDateMap As Boolean = False
    ''' <summary>
    ''' Raised when the first record enters an empty list; nothing here clears it.
    ''' </summary>
    Public blnForceDataRead As Boolean = False

    Public Sub New()
        strFormName = ""
        dttStartDate = DateTime.Now
        dttEndDate = DateTime.Now
        dttStartDateMap = DateTime.Now
        dttEndDateMap = DateTime.Now

        ' These start from the shared form-data defaults and are overwritten by the INI values
        ' once OpenIniFile runs.
        strDefaultColor = objFormData.strNoSelectColor
        strMultiColor = objFormData.strMultiColor

        ' Created before any record can be added, since every add and reset locks on it.
        objFileSync = New Object()

        lstRecords = New List(Of FormRecord)
        lstFilterSet = New List(Of FilterSet)
        dicRecordID = New Dictionary(Of String, FormRecord)
        dicMessageID = New Dictionary(Of String, FormRecord)

    End Sub

    ''' <summary>
    ''' Opens the settings file once and fills the fields from it; later calls return the cached
    ''' object without rereading, so changes on disk are picked up only after CloseInifile. Missing
    ''' keys fall back to the default given in each call.
    ''' </summary>
    Public Function OpenIniFile() As INIFile
        If objIniFile Is Nothing Then
            ' The directory and form name are joined as they are, with no separator added between
            ' them.
            Dim strPath = strFormDataDirectory & strFormName & ".ini"
            objIniFile = New INIFile(strPath, True, False)

            strDefaultColor = objIniFile.GetString("Color", "Default color", "Blue")
            strMultiColor = objIniFile.GetString("Color", "Multiple color", "White")
            strHomeColor = objIniFile.GetString("Color", "Home color", "Green")

            blnShowAllPoints = objIniFile.GetBoolean("Selection", "Show All", True)


            blnAutoCSV = objIniFile.GetBoolean("CSV File", "Auto Generate CSV", False)
            strCSVFile = objIniFile.GetString("CSV File", "CSV File Name", "")
            ' The KML settings are kept in the "CSV File" section alongside the CSV ones.
            blnAutoKML = objIniFile.GetBoolean("CSV File", "Auto Generate KML", False)
            strKMLFile = objIniFile.GetString("CSV File", "KML File Name", "")
            blnLimitStartDate = objIniFile.GetBoolean("CSV File", "Limit Start Date", False)
            dttStartDate = objIniFile.GetDateTime("CSV File", "Start Date", DateTime.Now)
            blnLimitEndDate = objIniFile.GetBoolean("CSV File", "Limit End Date", False)
            dttEndDate = objIniFile.GetDateTime("CSV File", "End Date", DateTime.Now)
            strColDelim = objIniFile.GetString("CSV File", "CSV Delimiter", "Comma")
            strDateFormat = objIniFile.GetString("CSV File", "Date Format", "mm/dd/yy")
            blnUTCtime = objIniFile.GetBoolean("CSV File", "UTC Time", False)

            strExportFile = objIniFile.GetString("Export File", "Export File Name", "")
            blnLimitStartDateExport = objIniFile.GetBoolean("Export File", "Limit Start Date", False)
            dttStartDateExport = objIniFile.GetDateTime("Export File", "Start Date", DateTime.Now)
            blnLimitEndDateExport = objIniFile.GetBoolean("Export File", "Limit End Date", False)
            dttEndDateExport = objIniFile.GetDateTime("Export File", "End Date", DateTime.Now)

            strCurrentFilter = objIniFile.GetString("Main", "Current Filter", "")

            ' Option Compare Text makes this test case-insensitive; any other value, including an
            ' empty one, selects a tab.
            If strColDelim = "Comma" Then
                strDelimChar = ","
            Else
                strDelimChar = vbTab
            End If
        End If

        OpenIniFile = objIniFile
    End Function

    ''' <summary>
    ''' Flushes pending settings and drops the cached file, so the next OpenIniFile call reads every
    ''' setting again.
    ''' </summary>
    Public Sub CloseInifile()
        If objIniFile IsNot Nothing Then
            objIniFile.Flush()
            objIniFile.Dispose()
            objIniFile = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Writes pending settings without releasing the file, so the cached values stay in use.
    ''' </summary>
    Public Sub Flush()
        If objIniFile IsNot Nothing Then
            objIniFile.Flush()
        End If
    End Sub

    ''' <summary>
    ''' Returns True and appends the record only if its message ID, its sender-and-date key and its
    ''' position-and-date key are all new. Each key not yet known is stored even when another check
    ''' fails, so a rejected record still blocks later records that share that key. Example: a
    ''' record with a new message ID but the same sender and date as an earlier one returns False,
    ''' yet its message ID is now indexed, so a resend of it is rejected too.
    ''' </summary>
    Public Function AddFormRecord(objForm As FormRecord) As Boolean
        AddFormRecord = True

        SyncLock objFileSync
            If dicMessageID.ContainsKey(objForm.strMessageId) Then
                AddFormRecord = False
            Else
                dicMessageID.Add(objForm.strMessageId, objForm)
            End If

            ' FormatNetworkDate decides how fine the date is, so two reports from one sender whose
            ' dates format to the same string count as duplicates.
            Dim strRecordId As String = objForm.strSender & "|" & FormatNetworkDate(objForm.dttDate)

            If dicRecordID.ContainsKey(strRecordId) Then
                AddFormRecord = False
            Else
                dicRecordID.Add(strRecordId, objForm)
            End If


            ' Six decimal places set the matching precision: 47.1234564 and 47.1234561 both become
            ' 47.123456. Records left at 0,0 have no position and are not checked against this key.
            If objForm.dblLatitude <> 0.0 OrElse objForm.dblLongitude <> 0.0 Then
                strRecordId = objForm.dblLatitude.ToString("0.000000") & "|" & objForm.dblLongitude.ToString("0.000000") _
                        & "|" & FormatNetworkDate(objForm.dttDate)

                If dicRecordID.ContainsKey(strRecordId) Then
                    AddFormRecord = False
                Else
                    dicRecordID.Add(strRecordId, objForm)
                End If
            End If

            If AddFormRecord Then
                lstRecords.Add(objForm)
                ' Count equals 1 only right after adding to an empty list, such as after
                ' ResetFormRecords.
                If lstRecords.Count = 1 Then blnForceDataRead = True
            End If
        End SyncLock
    End Function
    ''' <summary>
    ''' Replaces the list and indexes rather than clearing them, so any reference to the old list
    ''' held elsewhere keeps the old records.
    ''' </summary>
    Public Sub ResetFormRecords()
        SyncLock objFileSync
            lstRecords = New List(Of FormRecord)
            dicRecordID = New Dictionary(Of String, FormRecord)
            dicMessageID = New Dictionary(Of String, FormRecord)
        End SyncLock
    End Sub

    Public Sub Close()
        CloseInifile()
    End Sub

    ''' <summary>
    ''' Returns the pin whose colour equals strColor, compared case-insensitively under Option
    ''' Compare Text. If none matches, it falls back to the pin for strDefaultColor, then to the
    ''' Blue pin, and returns Nothing if aryPinColor has neither. Example: asking for "Purple" when
    ''' there is no such pin and strDefaultColor is "Red" gives the Red pin.
    ''' </summary>
    Public Function GetMarkerPin(strColor As String) As PinColorClass
        Dim objDefaultPin As PinColorClass = Nothing
        Dim objBluePin As PinColorClass = Nothing
        For Each objPin In aryPinColor
            If strColor = objPin.strColor Then Return objPin
            If objPin.strColor = strDefaultColor Then objDefaultPin = objPin
            If objPin.strColor = "Blue" Then objBluePin = objPin
        Next

        If objDefaultPin Is Nothing Then objDefaultPin = objBluePin

        Return objDefaultPin
    End Function
End Class

''' <summary>
''' One received form message: its header data, its position, and the labelled field values taken
''' from it.
''' </summary>
Public Class FormRecord
    Public strFormName As String = ""
    Public strMessageId As String = ""
    Public strFirstMessageId As String = ""
    Public strSender As String = ""
    Public strSubject As String = ""
    Public dttDate As New DateTime
    Public dblLatitude As Double = 0
    Public dblLongitude As Double = 0
    Public strLocSource As String = ""
    Public strMGRS As String = ""
    Public strAddress As String = ""
    Public lstValues As List(Of FormValue)
    Public objMapMarker As GMap.NET.WindowsForms.GMapMarker = Nothing
    Public enmMapMarkerType As GMap.NET.WindowsForms.Markers.GMarkerGoogleType

    Public Sub New()
        lstValues = New List(Of FormValue)
    End Sub
    ''' <summary>
    ''' Returns the first value whose label matches case-insensitively, or an empty string when no
    ''' label matches, which looks the same as an empty field. With intMaxLength 5, "Hello world"
    ''' becomes "Hello...", so the result can be three characters longer than the limit.
    ''' </summary>
    Public Function GetFieldValue(strLabel As String, Optional intMaxLength As Integer = 0) As String
        For Each objValue In lstValues
            If objValue.strLabel = strLabel Then
                Dim strFieldValue As String = objValue.strValue
                If intMaxLength > 0 AndAlso strFieldValue.Length > intMaxLength Then
                    strFieldValue = strFieldValue.Substring(0, intMaxLength) & "..."
                End If
                Return strFieldValue
            End If
        Next

        Return ""
    End Function
End Class
Public Class FormValue
    Public strLabel As String
    Public strValue As String
    Public lstChoices As New List(Of String)
    Public enmType As FormValueType = FormValueType.Text
End Class

Public Class FormColumn
    Public strName As String
    Public enmType As FormValueType
    ''' <summary>
    ''' Stays -1 until a position is assigned.
    ''' </summary>
    Public intIndex As Integer = -1
    Public lstValues As List(Of String)
    Public lstChoices As List(Of String)
    Public strColor As String = ""
    Public blnIncludeInSummary As Boolean
    ''' <summary>
    ''' Both dictionaries start as Nothing and must be created before use.
    ''' </summary>
    Public dicValues As SortedDictionary(Of String, String) = Nothing
    Public dicTextCount As SortedDictionary(Of String, ClassTextCount) = Nothing
    Public strSelectValue As String = ""
    Public strSelectOperator As String = "="
End Class


#Region "DYFI"
Public Class DYFIform
    Public eventType As String = ""
    Public exercise_id As String = ""
    Public fldSituation_felt As String = ""
    Public ciim_time As String = ""
    Public ciim_mapAddress As String = ""
    Public ciim_mapLat As String = ""
    Public ciim_mapLon As String = ""
    Public fldSituation_situation As String = ""
    Public fldSituation_floor As String = ""
    Public fldSituation_structureStories As String = ""
    Public fldSituation_sleep As String = ""
    Public fldExperience_shaking As String = ""
    Public fldExperience_reaction As String = ""
    Public fldExperience_response As String = ""
    Public fldExperience_stand As String = ""
    Public fldEffects_doors As String = ""
    Public fldEffects_sounds As String = ""
    Public fldEffects_shelved As String = ""
    Public fldEffects_pictures As String = ""
    Public fldEffects_furniture As String = ""
    Public fldEffects_appliances As String = ""
    Public fldEffects_walls As String = ""
    Public d_text As String = ""
    Public mapmmscale As String = ""
    Public BuildingDamage As String = ""
    Public language As String = ""
    Public timestamp As String = ""
    Public user_id As String = ""
    Public user_id_type As String = ""
    Public form_version As String = ""

End Class
#End Region

''' <summary>
''' Pairs a text value with the number of times it was counted.
''' </summary>
Public Class ClassTextCount
    Public strValue As String = ""
    Public intCount As Integer = 0
End Class
