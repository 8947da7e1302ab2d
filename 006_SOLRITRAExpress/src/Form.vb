' Holds the in-memory data for one form type. A FormSet reads its settings once from a per-form
' INI file and owns the list of FormRecord entries, each with a position and a list of FormValue
' label/value pairs. Records enter through AddFormRecord, which rejects duplicates by message id,
' by sender plus date, or by position plus date, all under the objFileSync lock that
' ResetFormRecords also takes. FormColumn describes a column built from those values, with
' selection and counting dictionaries. With Option Compare Text every string "=" here ignores
' case, but dictionary keys still compare case-sensitively.
Option Compare Text

Imports System.Text
Imports GMap.NET.WindowsForms
Imports GMap.NET
Imports GMap.NET.WindowsForms.Markers
Imports System.Drawing.Imaging


Public Class FormSet
    Public strFormName As String

    Public lstRecords As List(Of FormRecord)

    ''' <summary>
    ''' Holds two kinds of key in one dictionary, sender|date and lat|lon|date, so a key of one kind
    ''' can never collide with the other; entries are removed only by ResetFormRecords.
    ''' </summary>
    Private dicRecordID As Dictionary(Of String, FormRecord)
    ''' <summary>
    ''' Keyed by strMessageId, so a second record with the same id is always rejected.
    ''' </summary>
    Private dicMessageID As Dictionary(Of String, FormRecord)
    Public dicColumns As SortedDictionary(Of String, FormColumn) = Nothing

    Public lstFilterSet As List(Of FilterSet)

    Public strCurrentFilter As String = ""

    Public intDisplayHours As Integer = 0
    Public blnEnableMapFilters As Boolean = True
    Public blnMustMatchAll As Boolean = False

    Public strCSVFile As String = ""
    Public strKMLFile As String = ""
    Public strExportFile As String = ""

    Public blnAutoCSV As Boolean = False
    Public blnAutoKML As Boolean = False
    Public blnLimitStartDate As Boolean = False
    Public dttStartDate As Date
    Public blnLimitEndDate As Boolean = False
    Public dttEndDate As Date
    Public blnLimitStartDateExport As Boolean = False
    Public dttStartDateExport As Date
    Public blnLimitEndDateExport As Boolean = False
    Public dttEndDateExport As Date

    Public strColDelim As String
    Public strDelimChar As String

    Public strDefaultColor As String = "Blue"
    Public strMultiColor As String = "White"
    Public strHomeColor As String = "Green"

    Public blnShowAllPoints As Boolean = True
    Public blnFilterTextFields As Boolean = False
    Public blnFilterSummary As Boolean = False
    Public blnFilterCSV As Boolean = False
    Public blnFilterKML As Boolean = False
    Public blnFilterExport As Boolean = False

    Public strDateFormat As String = "mm/dd/yy"
    Public blnUTCtime As Boolean = False

    Public blnSingleMessage As Boolean = False

    Public objIniFile As INIFile = Nothing

    Public blnNewRecords As Boolean = False
    Public blnNeedColUpdate As Boolean = True

    ''' <summary>
    ''' Lock object shared by AddFormRecord and ResetFormRecords, so a reset cannot swap the
    ''' collections while a record is being checked and added.
    ''' </summary>
    Public objFileSync As Object

    Public dttAutoCSVPending As Date = Date.MinValue
    Public dttAutoKMLPending As Date = Date.MinValue

    Public enmDateLimit As FormMapRangeType = FormMapRangeType.None
    Public dttStartDateMap As Date
    Public dttEndDateMap As Date
    Public blnLimitStartDateMap As Boolean = False
    Public blnLimitEndDateMap As Boolean = False

    Public blnForceDataRead As Boolean = False

    ''' <summary>
    ''' Reads color defaults from objFormData, so objFormData must exist before any FormSet is
    ''' built. The date limits start at the current time until OpenIniFile loads the stored values.
    ''' </summary>
    Public Sub New()
        strFormName = ""
        dttStartDate = Date.Now
        dttEndDate = Date.Now
        dttStartDateMap = Date.Now
        dttEndDateMap = Date.Now
        ' These replace the "Blue" and "White" field initializers with the shared settings.
        strDefaultColor = objFormData.strNoSelectColor
        strMultiColor = objFormData.strMultiColor
        objFileSync = New Object()
        lstRecords = New List(Of FormRecord)
        lstFilterSet = New List(Of FilterSet)
        dicRecordID = New Dictionary(Of String, FormRecord)
        dicMessageID = New Dictionary(Of String, FormRecord)
    End Sub

    ''' <summary>
    ''' Loads the file only on the first call and caches it in objIniFile; later calls return the
    ''' cached object without rereading any setting until CloseInifile sets it back to Nothing. The
    ''' path joins strFormDataDirectory and strFormName directly, so the directory must already end
    ''' with a separator.
    ''' </summary>
    Public Function OpenIniFile() As INIFile
        If objIniFile Is Nothing Then
            Dim strIniFile As String = strFormDataDirectory & strFormName & ".ini"
            objIniFile = New INIFile(strIniFile, True, False)
            strDefaultColor = objIniFile.GetString("Color", "Default color", "Blue")
            strMultiColor = objIniFile.GetString("Color", "Multiple color", "White")
            strHomeColor = objIniFile.GetString("Color", "Home color", "Green")
            blnShowAllPoints = objIniFile.GetBoolean("Selection", "Show All", True)
            blnAutoCSV = objIniFile.GetBoolean("CSV File", "Auto Generate CSV", False)
            strCSVFile = objIniFile.GetString("CSV File", "CSV File Name", "")
            blnAutoKML = objIniFile.GetBoolean("CSV File", "Auto Generate KML", False)
            strKMLFile = objIniFile.GetString("CSV File", "KML File Name", "")
            blnLimitStartDate = objIniFile.GetBoolean("CSV File", "Limit Start Date", False)
            dttStartDate = objIniFile.GetDateTime("CSV File", "Start Date", Date.Now)
            blnLimitEndDate = objIniFile.GetBoolean("CSV File", "Limit End Date", False)
            dttEndDate = objIniFile.GetDateTime("CSV File", "End Date", Date.Now)
            strColDelim = objIniFile.GetString("CSV File", "CSV Delimiter", "Comma")
            strDateFormat = objIniFile.GetString("CSV File", "Date Format", "mm/dd/yy")
            blnUTCtime = objIniFile.GetBoolean("CSV File", "UTC Time", False)
            strExportFile = objIniFile.GetString("Export File", "Export File Name", "")
            blnLimitStartDateExport = objIniFile.GetBoolean("Export File", "Limit Start Date", False)
            dttStartDateExport = objIniFile.GetDateTime("Export File", "Start Date", Date.Now)
            blnLimitEndDateExport = objIniFile.GetBoolean("Export File", "Limit End Date", False)
            dttEndDateExport = objIniFile.GetDateTime("Export File", "End Date", Date.Now)
            strCurrentFilter = objIniFile.GetString("Main", "Current Filter", "")
            ' Under Option Compare Text "comma" or "COMMA" also give a comma; every other value
            ' gives a tab.
            If strColDelim = "Comma" Then
                strDelimChar = ","
            Else
                strDelimChar = vbTab
            End If
        End If
        Return objIniFile
    End Function

    ''' <summary>
    ''' Flushes before disposing so pending writes are kept. A later OpenIniFile then builds a new
    ''' INIFile and reloads every setting, overwriting any in-memory changes.
    ''' </summary>
    Public Sub CloseInifile()
        If objIniFile IsNot Nothing Then
            objIniFile.Flush()
            objIniFile.Dispose()
            objIniFile = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Writes pending settings but keeps the file open; does nothing if OpenIniFile has not been
    ''' called.
    ''' </summary>
    Public Sub Flush()
        If objIniFile IsNot Nothing Then
            objIniFile.Flush()
        End If
    End Sub

    ''' <summary>
    ''' A record is kept only if none of its keys has been seen before. Every check still runs
    ''' and stores its key even after an earlier one fails, so a rejected record's keys also block
    ''' later records.
    ''' </summary>
    Public Function AddFormRecord(objForm As FormRecord) As Boolean
        Dim blnAdd As Boolean = True
        SyncLock objFileSync
            If dicMessageID.ContainsKey(objForm.strMessageId) Then
                blnAdd = False
            Else
                dicMessageID.Add(objForm.strMessageId, objForm)
            End If

            ' Two messages with different ids from the same sender at the same formatted time
            ' produce the same key, so the second is rejected.
            Dim strKey As String = objForm.strSender & "|" & FormatNetworkDate(objForm.dttDate)
            If dicRecordID.ContainsKey(strKey) Then
                blnAdd = False
            Else
                dicRecordID.Add(strKey, objForm)
            End If

            ' Coordinates are fixed to six decimals, e.g. 47.6062 becomes "47.606200". Records
            ' with no position keep 0.0 and are not checked against this key.
            If objForm.dblLatitude <> 0.0 OrElse objForm.dblLongitude <> 0.0 Then
                strKey = objForm.dblLatitude.ToString("0.000000") & "|" & objForm.dblLongitude.ToString("0.000000") & "|" & FormatNetworkDate(objForm.dttDate)

                If dicRecordID.ContainsKey(strKey) Then
                    blnAdd = False
                Else
                    dicRecordID.Add(strKey, objForm)
                End If
            End If

            ' blnForceDataRead is set whenever the list goes from empty to one record, including
            ' the first add after ResetFormRecords; nothing in this file clears it.
            If blnAdd Then
                lstRecords.Add(objForm)
                If lstRecords.Count = 1 Then
                    blnForceDataRead = True
                End If
            End If
        End SyncLock

        Return blnAdd
    End Function

    ''' <summary>
    ''' Builds new collections rather than clearing them, so a caller still holding the old
    ''' lstRecords keeps its contents.
    ''' </summary>
    Public Sub ResetFormRecords()
        SyncLock objFileSync
            lstRecords = New List(Of FormRecord)
            dicRecordID = New Dictionary(Of String, FormRecord)
            dicMessageID = New Dictionary(Of String, FormRecord)
        End SyncLock
    End Sub

    ''' <summary>
    ''' After Close, AddFormRecord meets Nothing dictionaries until ResetFormRecords builds new
    ''' ones; lstFilterSet and dicColumns are not rebuilt by anything here.
    ''' </summary>
    Public Sub Close()
        CloseInifile()
        lstRecords = Nothing
        dicRecordID = Nothing
        dicMessageID = Nothing
        lstFilterSet = Nothing
        dicColumns = Nothing
    End Sub

    ''' <summary>
    ''' Returns the first pin whose color matches strColor, ignoring case. Only when none matches
    ''' does the fallback apply: the last pin seen matching strDefaultColor, else the last named
    ''' Blue, else Nothing. Example: with "Purple" absent and strDefaultColor "Red" present, the Red
    ''' pin is returned.
    ''' </summary>
    Public Function GetMarkerPin(strColor As String) As PinColorClass
        Dim objPCDefault As PinColorClass = Nothing
        Dim objPCBest As PinColorClass = Nothing

        For Each objPC As PinColorClass In aryPinColor
            If strColor = objPC.strColor Then
                Return objPC
            End If

            If objPC.strColor = strDefaultColor Then
                objPCDefault = objPC
            End If

            If objPC.strColor = "Blue" Then
                objPCBest = objPC
            End If
        Next

        If objPCDefault Is Nothing Then
            objPCDefault = objPCBest
        End If

        Return objPCDefault
    End Function
End Class

Public Class FormRecord
    Public strFormName As String = ""
    Public strMessageId As String = ""
    Public strFirstMessageId As String = ""
    Public strSender As String = ""
    Public strSubject As String = ""
    ''' <summary>
    ''' Nothing on a Date gives Date.MinValue.
    ''' </summary>
    Public dttDate As Date = Nothing
    ''' <summary>
    ''' Latitude and longitude both 0.0 mean no position, and AddFormRecord then skips the position
    ''' key.
    ''' </summary>
    Public dblLatitude As Double = 0.0
    Public dblLongitude As Double = 0.0
    Public strLocSource As String = ""
    Public strMGRS As String = ""
    Public strAddress As String = ""
    Public lstValues As List(Of FormValue)
    Public objMapMarker As GMapMarker = Nothing
    Public enmMapMarkerType As GMarkerGoogleType
    Public Sub New()
        lstValues = New List(Of FormValue)
    End Sub

    ''' <summary>
    ''' Returns the value of the first FormValue whose label matches, ignoring case, or "" when no
    ''' label matches. Example: with intMaxLength 10 a 15-character value becomes its first 10
    ''' characters plus "...", 13 in all; zero or a negative number leaves it whole.
    ''' </summary>
    Public Function GetFieldValue(strLabel As String, Optional intMaxLength As Integer = 0) As String
        For Each objValue As FormValue In lstValues
            If objValue.strLabel = strLabel Then
                Dim strValue As String = objValue.strValue

                If intMaxLength > 0 AndAlso strValue.Length > intMaxLength Then
                    strValue = strValue.Substring(0, intMaxLength) & "..."
                End If

                Return strValue
            End If
        Next

        Return ""
    End Function
End Class

Public Class FormValue
    Public strLabel As String
    Public strValue As String
    Public lstChoices As List(Of String) = New List(Of String)
    Public enmType As FormValueType = FormValueType.Text
End Class

Public Class FormColumn
    Public strName As String
    Public enmType As FormValueType
    ''' <summary>
    ''' -1 until a position is assigned.
    ''' </summary>
    Public intIndex As Integer = -1
    Public lstValues As List(Of String)
    Public lstChoices As List(Of String)
    Public strColor As String = ""
    Public blnIncludeInSummary As Boolean
    ''' <summary>
    ''' Starts as Nothing, so code using it or dicTextCount must check it first.
    ''' </summary>
    Public dicValues As SortedDictionary(Of String, String) = Nothing
    Public dicTextCount As SortedDictionary(Of String, ClassTextCount) = Nothing
    Public strSelectValue As String = ""
    ''' <summary>
    ''' With strSelectValue empty and operator "=", a column starts with no selection value set.
    ''' </summary>
    Public strSelectOperator As String = "="
End Class

''' <summary>
''' Plain holder of string fields, each defaulting to "" so none starts as Nothing.
''' </summary>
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

''' <summary>
''' Pairs a text value with how often it occurs; it is the value type of FormColumn.dicTextCount.
''' </summary>
Public Class ClassTextCount
    Public strValue As String = ""
    Public intCount As Integer = 0
End Class
