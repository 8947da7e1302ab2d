Namespace My.Resources

    ' The project's image resources. Their image files are missing, so each name the code uses
    ' gives a blank 16 x 16 placeholder image.
    Friend Module Resources

        Private objResourceManager As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If objResourceManager Is Nothing Then objResourceManager = New PlaceholderResourceManager
                Return objResourceManager
            End Get
        End Property

        Friend ReadOnly Property IconFormMap1() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IconFormMap1"), System.Drawing.Bitmap)
            End Get
        End Property

        Private Class PlaceholderResourceManager
            Inherits Global.System.Resources.ResourceManager

            Public Overrides Function GetObject(name As String) As Object
                If {"IconFindActive", "IconFindMessages", "IconFormMap1"}.Contains(name) Then Return New System.Drawing.Bitmap(16, 16)
                Return Nothing
            End Function
        End Class

    End Module

End Namespace
