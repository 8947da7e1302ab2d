Option Compare Text

Imports System.Text
Imports System.IO
Imports NReco.PdfGenerator
Imports System.Web
Imports System.Xml

''' <summary>
''' Checks a received form's XML against size and structure limits, reads its display form name and
''' variables, and fills the matching HTML template, either as a file or as PDF bytes. Both entry
''' points first call ScanXmlVariables. That method runs ValidateReceivedFormXml as a streaming
''' pre-pass, then parses the XML, rebuilds dicVar and sets strDisplayFileName. The merge step reads
''' those two fields, so the scan must succeed before any merge. Failures travel as message strings:
''' the scan returns one, and the entry points store it in strLastError and return Nothing.
''' </summary>
Public Class MergeFormVariables
    ''' <summary>
    ''' The error messages in ScanXmlVariables spell out 10,000 and 16 MB as text, so changing
    ''' either limit also means changing its message.
    ''' </summary>
    Public Const intMaximumReceivedFormVariables As Integer = 10000
    Public Const lngMaximumReceivedFormVariableCharacters As Long = 16777216
    Private Const lngMaximumReceivedFormXmlCharacters As Long = 41943040 ' 40 MB processing safeguard
    Private Const intMaximumReceivedFormXmlElements As Integer = 20000
    Private Const intMaximumReceivedFormXmlNameCharacters As Integer = 1024

    ''' <summary>
    ''' Both this field and strDisplayFileName are set only by a successful scan; FormToHtmlFile and
    ''' ConvertFormToPdf rely on them afterwards.
    ''' </summary>
    Dim strDisplayFormName As String
    Dim strDisplayFileName As String
    Dim strPdfFileName As String = ""
    ''' <summary>
    ''' An empty string means the last operation succeeded; ConvertFormToPdf also reads it to detect
    ''' a failure inside ConvertHtmlToPdf.
    ''' </summary>
    Public strLastError As String = ""

    'Declare a Variable Storage Dictionary for Storing Form Variables
    Dim dicVar As Dictionary(Of String, TemplateVariable) = New Dictionary(Of String, TemplateVariable)

    ''' <summary>
    ''' Returns Nothing when the scan fails, and the reason is then left in strLastError.
    ''' </summary>
    Public Function FormToHtmlFile(strXml As String) As String

        strLastError = ScanXmlVariables(strXml)
        If strLastError <> "" Then Return Nothing

        Dim ProcessTagFields As New ProcessTagFields
        Return ProcessTagFields.ConvertFormToHtmlFile(strDisplayFileName, dicVar)

    End Function

    ''' <summary>
    ''' Returns "" on success; any other value is a message meant for the user.
    ''' </summary>
    Private Function ScanXmlVariables(strXml As String) As String

        Try

            Dim strXmlError = ValidateReceivedFormXml(strXml)
            If strXmlError <> "" Then Return strXmlError

            ' The dictionary is cleared only after the raw XML passes validation, so each
            ' successful scan starts from an empty set of variables.
            dicVar.Clear()

            Dim strVarName As String, strVarValue As String
            Dim xmlMessage As XMLlib.XMLelement = New XMLlib.XMLclass().Parse(strXml, False)

            If xmlMessage Is Nothing Then Return "The form data is not correctly formed"

            Dim xmlParameterRoot As XMLlib.XMLelement = xmlMessage.Find("form_parameters")

            If xmlParameterRoot Is Nothing Then Return "The form data XML file is missing the form_parameters section"

            'Determine Form Name for Display Form
            strDisplayFormName = xmlParameterRoot.ValueOf("display_form")

            If strDisplayFormName = "" Then Return "The display form name in the XML file is blank"
            If strDisplayFormName.Length > 260 Then Return "The display form name in the XML file is too long"

            'Set Up Instance Variables as a Variables Dictionary
            Dim VariablesRoot As XMLlib.XMLelement = xmlMessage.Find("variables")
            If VariablesRoot Is Nothing Then Return "The variables section of the XML file is missing"

            Dim VariablesList As List(Of XMLlib.XMLelement) = VariablesRoot.Elements()
            If VariablesList Is Nothing Then Return "The variables section of the XML data is not properly formed"
            ' This count covers only the direct children of the variables element, while
            ' ValidateReceivedFormXml's 20,000 limit counts every element in the document.
            If VariablesList.Count > intMaximumReceivedFormVariables Then Return "The form data XML file contains more than 10,000 variables"

            Dim lngTotalVariableCharacters As Long = 0

            For Each variable As XMLlib.XMLelement In VariablesList
                Try
                    ' Names are lowercased, so "Name" and "name" end up in the same dictionary
                    ' entry.
                    strVarName = variable.strName.ToLower
                    strVarValue = DecodeReceivedFormVariableValue(variable.strValue)
                    ' The running total uses the decoded value, including any inserted <br> tags,
                    ' so a value full of line breaks counts about four characters per break.
                    lngTotalVariableCharacters += strVarValue.Length

                    If lngTotalVariableCharacters > lngMaximumReceivedFormVariableCharacters Then
                        Return "The form data XML file contains more than 16 MB of variable data"
                    End If

                    ' When a name appears more than once, the later value overwrites the earlier
                    ' one.
                    If dicVar.ContainsKey(strVarName) Then
                        dicVar(strVarName).strValue = strVarValue
                        dicVar(strVarName).blnIncludeInXML = False

                    Else
                        Dim tmpVar As TemplateVariable = New TemplateVariable
                        tmpVar.strName = strVarName
                        tmpVar.strValue = strVarValue
                        tmpVar.blnIncludeInXML = False
                        dicVar.Add(strVarName, tmpVar)

                    End If

                Catch

                    Return "Exception building variable dictionary: " & Err.Description
                End Try
            Next

            ' The suffix is added only when ".html" appears nowhere in the name, in any case; for
            ' example, "Report" becomes "Report.html".
            If strDisplayFormName.IndexOf(".html", StringComparison.InvariantCultureIgnoreCase) < 0 Then
                strDisplayFormName += ".html"
            End If

            Dim DisplayFormFileDescriptor As FileDescriptor
            DisplayFormFileDescriptor = FindTemplateFile(strDisplayFormName)
            If DisplayFormFileDescriptor Is Nothing Then Return "The required display html page is not available: " & strDisplayFormName & vbCrLf & vbCrLf & "You or the other party may be using an older version of this form, or this template name is no longer used. The text in the message body can still be read and replied too. Ensure both sides have latest template packs."
            strDisplayFileName = DisplayFormFileDescriptor.FullPath
            Return ""
        Catch

            ' The exception is logged as well as returned, while failures inside the loop are only
            ' returned.
            Exceptions("MergeFormVariables.ScanXmlVariables exception: " & Err.Description)
            Return "Exception scanning XML variables: " & Err.Description
        End Try

    End Function

    ''' <summary>
    ''' Uses a forward-only XmlReader to enforce limits before the custom parser sees the text. DTDs
    ''' are prohibited, so any DOCTYPE raises XmlException and entity expansion never happens.
    ''' </summary>
    Public Shared Function ValidateReceivedFormXml(strXml As String) As String

        If String.IsNullOrEmpty(strXml) Then Return "The form data XML file is empty"
        ' Rejects oversized input before any parsing; the MaxCharactersInDocument setting enforces
        ' the same limit again inside the reader.
        If strXml.Length > lngMaximumReceivedFormXmlCharacters Then Return "The form data XML file exceeds the 40 MB processing limit"

        Try
            Dim settings As XmlReaderSettings = New XmlReaderSettings() With {
                .DtdProcessing = DtdProcessing.Prohibit,
                .XmlResolver = Nothing,
                .CheckCharacters = True,
                .MaxCharactersInDocument = lngMaximumReceivedFormXmlCharacters
            }

            Dim intElementCount As Integer = 0
            Using stringReader As StringReader = New StringReader(strXml)
                Using reader As XmlReader = XmlReader.Create(stringReader, settings)
                    While reader.Read()
                        ' Every element at any depth counts toward the limit, including the root
                        ' element.
                        If reader.NodeType = XmlNodeType.Element Then
                            intElementCount += 1
                            If intElementCount > intMaximumReceivedFormXmlElements Then
                                Return "The form data XML file contains more than 20,000 elements"
                            End If

                            If reader.Name.Length > intMaximumReceivedFormXmlNameCharacters Then
                                Return "The form data XML file contains an element name longer than 1,024 characters"
                            End If
                        End If
                    End While
                End Using
            End Using

        Catch ex As XmlException
            Return "The form data XML file is malformed or contains prohibited XML: " & ex.Message

        Catch ex As ArgumentException
            Return "The form data XML file could not be parsed: " & ex.Message

        End Try

        Return ""

    End Function

    ''' <summary>
    ''' For example, "a+b%20c&amp;amp;" is HTML-decoded to "a+b%20c&amp;". It becomes
    ''' "a%2Bb%20c&amp;" so that UrlDecode keeps the literal plus instead of turning it into a
    ''' space. After decoding it is "a+b c&amp;", and after re-encoding it is "a+b c&amp;amp;".
    ''' </summary>
    Public Shared Function DecodeReceivedFormVariableValue(strStoredValue As String) As String

        Dim strValue As String = strStoredValue
        ' Concatenating with "" turns Nothing into an empty string, so the calls that follow
        ' always receive a string.
        strValue = strValue & ""
        strValue = HttpUtility.HtmlDecode(strValue)
        strValue = strValue.Replace("+", "%2B")
        strValue = HttpUtility.UrlDecode(strValue)
        strValue = HttpUtility.HtmlEncode(strValue)

        Dim builder As New StringBuilder(strValue.Length)

        'Convert cr/lf to html break
        For Each c As Char In strValue
            ' Each LF becomes <br> and each CR is dropped, so "x" CR LF "y" becomes "x<br>y", and
            ' a lone CR simply disappears.
            If c = vbLf Then
                builder.Append("<br>")

            ElseIf c <> vbCr Then
                builder.Append(c)

            End If

        Next c

        Return builder.ToString

    End Function

    Public Function ConvertFormToPdf(strFormFileName As String, strXml As String) As Byte()

        strLastError = ScanXmlVariables(strXml)
        If strLastError <> "" Then Return Nothing

        Dim ProcessTagFields As New ProcessTagFields

        'Replace Form Fields with Data
        Dim strDisplayFormText As String = ProcessTagFields.ReplaceFormFields(strDisplayFileName, dicVar)

        ' An empty merge result counts as a failure, just like Nothing.
        If strDisplayFormText Is Nothing OrElse strDisplayFormText = "" Then
            strLastError = "Error merging variables with html form file"
            Return Nothing
        End If

        ' For example, "SOLRITRA_Express_Report_Viewer.xml" becomes "Report.pdf". The name is stored
        ' before conversion, so PdfFileName returns it even if PDF generation then fails.
        strPdfFileName = strFormFileName.Replace(".xml", ".pdf")
        strPdfFileName = strPdfFileName.Replace("SOLRITRA_Express_", "").Replace("_Viewer", "")

        'Convert to Pdf
        Dim bytPdf() As Byte = ConvertHtmlToPdf(strDisplayFormText)
        ' ConvertHtmlToPdf reports failure only through strLastError, which the successful scan
        ' left empty.
        If strLastError <> "" Then Return Nothing

        Return bytPdf

    End Function

    Private Function ConvertHtmlToPdf(strHtml As String) As Byte()

        Try

            Dim bytPdf() As Byte
            Dim htmlToPdf As HtmlToPdfConverter = New HtmlToPdfConverter()
            Try
                ' Any error while setting the license is ignored, so PDF generation is still
                ' attempted.
                htmlToPdf.License.SetLicenseKey("YOUR_LICENSE_OWNER", "YOUR_LICENSE_KEY")
            Catch


            End Try

            bytPdf = htmlToPdf.GeneratePdf(strHtml)
            Return bytPdf

        Catch

            strLastError = "Error generating pdf file: " & Err.Description
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns "" until ConvertFormToPdf has run past its merge step.
    ''' </summary>
    Public Function PdfFileName() As String

        Return strPdfFileName

    End Function

    ''' <summary>
    ''' Returns the same value as the public strLastError field.
    ''' </summary>
    Public Function LastError() As String

        Return strLastError

    End Function

End Class
