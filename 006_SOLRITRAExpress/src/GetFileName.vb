' Collects the path, file type and column delimiter for an import through a dialog form. Callers
' set CurrentFileType, ColumnDelimiter and CurrentFileName before showing it. Load mirrors the
' type and delimiter fields into the radio buttons, and Next copies the checked buttons back into
' those fields before closing. After the form closes, GetFileInformation hands all three values
' back by reference. Text comparison makes string matching, including the Select Case on the
' delimiter, case-insensitive.
Option Compare Text

Public Class GetFileName
#Region "Types"
    Public Enum ImportFileType
        CSVfile
        SimpleText
    End Enum
#End Region
#Region "Member Variables"
    ''' <summary>
    ''' "*" is the value paired with the Auto delimiter button; tab, semicolon and comma are the
    ''' other values stored here.
    ''' </summary>
    Private m_strColumnDelimiter As String = "*"
    Private m_enmFileType As ImportFileType = ImportFileType.CSVfile
#End Region
#Region "New object"
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub
#End Region
#Region "Properties"
    Public Property ColumnDelimiter() As String
        Get
            Return m_strColumnDelimiter
        End Get
        Set(ByVal Value As String)
            m_strColumnDelimiter = Value
        End Set
    End Property

    Public Property CurrentFileType() As ImportFileType
        Get
            Return m_enmFileType
        End Get
        Set(ByVal Value As ImportFileType)
            m_enmFileType = Value
        End Set
    End Property

    ''' <summary>
    ''' The file name has no field of its own; it lives in the text box, so browsing or typing
    ''' changes it directly.
    ''' </summary>
    Public Property CurrentFileName() As String
        Get
            Return txtFileName.Text
        End Get
        Set(ByVal Value As String)
            txtFileName.Text = Value
        End Set
    End Property


#End Region
#Region "Form Load"
    Private Sub GetFileName_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Define file types

        Select Case m_enmFileType
            Case ImportFileType.CSVfile
                Me.btnFileTypeCSV.Checked = True

            Case ImportFileType.SimpleText
                Me.btnFileTypeSimple.Checked = True


        End Select

        ' A delimiter outside the four listed values leaves every delimiter button unchanged by
        ' this code.
        Select Case m_strColumnDelimiter

            Case "*"
                btnDelimAuto.Checked = True
            Case vbTab
                btnDelimTab.Checked = True
            Case ";"
                btnDelimSemicolon.Checked = True
            Case ","
                btnDelimComma.Checked = True

        End Select

        txtFileName.Focus()
        txtFileName.Select()

    End Sub
#End Region
#Region "Show Form for selection"
    ''' <summary>
    ''' Call this after the form closes. If the user cancelled, type and delimiter still hold the
    ''' values set before showing, while the file name is whatever the text box holds at that
    ''' moment.
    ''' </summary>
    Sub GetFileInformation(ByRef strFileName As String, ByRef enmFileType As ImportFileType, ByRef strColumnDelimiter As String)

        strFileName = txtFileName.Text
        enmFileType = m_enmFileType
        strColumnDelimiter = m_strColumnDelimiter


    End Sub
#End Region

    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        ' Filter index 1 makes the CSV and text filter the first one shown; the chosen path is
        ' written only when the user confirms with OK.
        Dim dlgOpen As New OpenFileDialog
        dlgOpen.Title = "Please select the file to import"
        dlgOpen.DefaultExt = ".csv"
        dlgOpen.Filter = "CSV and text files (*.csv, *.txt)|*.csv;*.txt|All files (*.*)|*.*"
        dlgOpen.FilterIndex = 1
        If dlgOpen.ShowDialog = Windows.Forms.DialogResult.OK Then
            Me.txtFileName.Text = dlgOpen.FileName
        End If
    End Sub

    ''' <summary>
    ''' Closing here skips the copy-back in Next, so the type and delimiter fields keep their
    ''' earlier values.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If btnDelimTab.Checked Then
            m_strColumnDelimiter = vbTab
        Else
            If btnDelimSemicolon.Checked Then
                m_strColumnDelimiter = ";"
            Else
                m_strColumnDelimiter = ","
            End If
        End If

        If btnFileTypeCSV.Checked Then
            m_enmFileType = ImportFileType.CSVfile
        Else
            m_enmFileType = ImportFileType.SimpleText
        End If

        Me.Close()

    End Sub

    Public Property FileName() As String
        Get
            Return txtFileName.Text
        End Get
        Set(ByVal value As String)
            txtFileName.Text = value
        End Set
    End Property

    Private Sub btnFileTypeCSV_CheckedChanged(sender As Object, e As EventArgs) Handles btnFileTypeCSV.CheckedChanged
        If btnFileTypeCSV.Checked = True Then
            DelimiterGroup.Enabled = True
            btnDelimAuto.Enabled = True
            btnDelimTab.Enabled = True
            btnDelimSemicolon.Enabled = True
            btnDelimComma.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Choosing simple text only disables the delimiter controls; the checked delimiter stays
    ''' checked and is still read by Next.
    ''' </summary>
    Private Sub btnFileTypeSimple_CheckedChanged(sender As Object, e As EventArgs) Handles btnFileTypeSimple.CheckedChanged
        If btnFileTypeSimple.Checked = True Then
            DelimiterGroup.Enabled = False
            btnDelimAuto.Enabled = False
            btnDelimTab.Enabled = False
            btnDelimSemicolon.Enabled = False
            btnDelimComma.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' The delimiter buttons are tested in the order Auto, Tab, Semicolon, and comma is the
    ''' fallback. For example, with only Comma checked, or with no delimiter button checked at all,
    ''' the field becomes ",".
    ''' </summary>
    Private Sub btnNext_Click(sender As Object, e As EventArgs) Handles btnNext.Click
        If btnFileTypeCSV.Checked Then
            m_enmFileType = ImportFileType.CSVfile
        Else
            m_enmFileType = ImportFileType.SimpleText
        End If
        ' Handle the delimiter character
        If btnDelimAuto.Checked Then
            m_strColumnDelimiter = "*"
        Else
            If btnDelimTab.Checked Then
                m_strColumnDelimiter = vbTab
            Else
                If btnDelimSemicolon.Checked Then
                    m_strColumnDelimiter = ";"
                Else
                    m_strColumnDelimiter = ","
                End If
            End If
        End If

        Me.Close()


    End Sub
End Class
