Option Compare Text
Option Strict Off
Option Explicit On


Public Class MergeFormVariables
    Private strDisplayFormName As String
    Private strDisplayFileName As String
    Private strPdfFileName As String = ""
    Public strLastError As String = ""
    Private dicVar As New Dictionary(Of String, TemplateVariable)

    Public Function FormToHtmlFile(ByVal strXml As String) As String

        'This function accepts an xml string.
        '   Two sections of the xml string; form_parameters and variables are scanned for field variables
        '   Then an html (Display_Form_Name.html) template is scanned for the form variables
        '   This version writes the form variables into the html file and returns the html file name
        '   Other versions generate an html string or write a PDF file.

        strLastError = ScanXmlVariables(strXml)
        If strLastError <> "" Then Return Nothing

        Dim objProcessTagFields As New ProcessTagFields : Return objProcessTagFields.ConvertFormToHtmlFile(strDisplayFileName, dicVar)

    End Function

    Private Function ScanXmlVariables(ByVal strXml As String) As String

        'This function pulls the form_parameters and variables sections of an xml form string.
        '   The function returns an error string if it has a problem.  A null string means success
        '   The dictionary variable dicVar is written with the variables read from the xml string.


        Try

            Dim strVariableName As String
            Dim strVariableValue As String
            Dim strVariable As String

            '   Parse the passed XML string into 2 XML elements.  parentXE holds the form_parameters section.  variablesXE holds the variables section.

            Dim parentXE As XMLlib.XMLelement = New XMLlib.XMLclass().Parse(strXml, False)

            If parentXE Is Nothing Then Return "The form data is not correctly formed"

            '   Get the form_parameter information

            Dim paramsXE As XMLlib.XMLelement = parentXE.Find("form_parameters")        'Get just the form_parameters section

            If paramsXE Is Nothing Then Return "The form data XML file is missing the form_parameters section"

            strDisplayFormName = paramsXE.ValueOf("display_form", "")                   'Get the form_parameters.display_form value

            If strDisplayFormName = "" Then Return "The display form name in the XML file is blank"

            '   Loop through the variables collection and create a template variable collection

            Dim variablesXE As XMLlib.XMLelement = parentXE.Find("variables")           'Get just the variables section

            If variablesXE Is Nothing Then Return "The variables section of the XML file is missing"

            Dim arrVariables As List(Of XMLlib.XMLelement) = variablesXE.Elements("")        'Array list of all of the variable elements (1 for each variable)

            If arrVariables Is Nothing Then Return "The variables section of the XML data is not properly formed"


            For Each XE As XMLlib.XMLelement In arrVariables
                Try
                    strVariableName = XE.strName.ToLower                          'Variable name from the variable xml tag
                    strVariableValue = XE.strValue                                'Variable value from inner text of the XE element
                    strVariableValue = strVariableValue.Replace("+", "%2B")     'Convert + to %2B otherwise UrlDecode interprets it as a space
                    strVariable = System.Web.HttpUtility.HtmlEncode(System.Web.HttpUtility.UrlDecode(strVariableValue))  'Convert xml variable text, translate the URL escape sequences such as %2B to characters, then HTML-encode the text
                    strVariableValue = ""   'Convert any /n into <br>

                    For J As Integer = 0 To strVariable.Length - 1
                        If strVariable(J) = vbLf Then
                            strVariableValue &= "<br>"
                        ElseIf strVariable(J) = vbCr Then
                            'Skip these
                        Else
                            strVariableValue &= strVariable(J)
                        End If
                    Next

                    If dicVar.ContainsKey(strVariableName) Then
                        dicVar(strVariableName).strValue = strVariableValue
                        dicVar(strVariableName).blnIncludeInXML = False
                    Else
                        Dim objTemplateVariable As New TemplateVariable
                        objTemplateVariable.strName = strVariableName
                        objTemplateVariable.strValue = strVariableValue
                        objTemplateVariable.blnIncludeInXML = False
                        dicVar.Add(strVariableName, objTemplateVariable)
                    End If
                Catch
                    Return "Exception building variable dictionary: " & Err.Description
                End Try
            Next

            '   Get the name of the display form template - Assumes any necessary path information is in the xml data (Yes, it is)

            If strDisplayFormName.IndexOf(".html", StringComparison.InvariantCultureIgnoreCase) < 0 Then strDisplayFormName &= ".html"  'We will accept the form name without the .html extension

            Dim objFileDescriptor As FileDescriptor = FindTemplateFile(strDisplayFormName)       'See if the template is in the SOLRITRA Express/templates folder

            If objFileDescriptor Is Nothing Then Return "The required display html page is not available: " & strDisplayFormName & vbCrLf & vbCrLf & "You or the other party may be using an older version of this form, or this template name is no longer used. The text in the message body can still be read and replied too. Ensure both sides have latest template packs."

            strDisplayFileName = objFileDescriptor.FullPath

            Return ""

        Catch
            Exceptions("MergeFormVariables.ScanXmlVariables exception: " & Err.Description, True)
            Return "Exception scanning XML variables: " & Err.Description
        End Try

    End Function

    Public Function ConvertFormToPdf(ByVal strFormFileName As String, ByVal strXml As String) As Byte()

        'This function accepts an xml string.
        '   Then a pdf file is generated from the specified display form html page populated with the variables.

        '   Two sections of the xml string; form_parameters and variables are scanned for field variables
        '   from the xml variables, an html version of the form is created by replacing tagged items in the html
        '   using the xml variables.

        strLastError = ScanXmlVariables(strXml)
        If strLastError <> "" Then Return Nothing

        Dim objProcessTagFields As New ProcessTagFields
        Dim strHTML As String = objProcessTagFields.ReplaceFormFields(strDisplayFileName, dicVar)

        If strHTML Is Nothing OrElse strHTML = "" Then
            strLastError = "Error merging variables with html form file"
            Return Nothing
        End If

        '   Convert from form binary file name to pdf binary file name
        '   SOLRITRA_Express_Form_0.xml is the pdf name to use for attachment_0.bin

        strPdfFileName = strFormFileName.Replace(".xml", ".pdf")        'This pdf filename is used to save the pdf file.
        strPdfFileName = strPdfFileName.Replace("SOLRITRA_Express_", "").Replace("_Viewer", "") 'If we use a RE viewer form, pull out the _Viewer indicator

        'Now we know the html file name (created by the form fill in data and user input and send) and the pdf file name to save it to

        Dim bytPdf As Byte() = ConvertHtmlToPdf(strHTML) 'Take the html string and convert it into a pdf file
        If strLastError <> "" Then Return Nothing

        Return bytPdf

    End Function
    Private Function ConvertHtmlToPdf(ByVal strHtml As String) As Byte()
        Try
            Dim objHtmlToPdfConverter As New NReco.PdfGenerator.HtmlToPdfConverter

            Try
                objHtmlToPdfConverter.License.SetLicenseKey( _
                "YOUR_LICENSE_OWNER", _
                "YOUR_LICENSE_KEY")

            Catch
            End Try

            Return objHtmlToPdfConverter.GeneratePdf(strHtml)
        Catch
            strLastError = "Error generating pdf file: " & Err.Description
            Return Nothing
        End Try
    End Function

    Public Function PdfFileName() As String
        'Returns the name of the pdf file generated by ConvertFormToPdf
        Return strPdfFileName
    End Function
    Public Function LastError() As String
        Return strLastError
    End Function

End Class
