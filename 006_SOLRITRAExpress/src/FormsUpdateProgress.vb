''' <summary>
''' Adds no members; the window is built entirely by its designer-generated InitializeComponent.
''' </summary>
Public Class FormsUpdateProgress

End Class
