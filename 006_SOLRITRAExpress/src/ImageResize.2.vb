Option Explicit On
Option Strict On
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging

''' <summary>
''' Holds the untouched original and the latest resized copy. Every resize starts again from the
''' original, so repeated resizes never add up quality loss.
''' </summary>
Public Class ImageResize
    Dim objOriginalImage As Bitmap
    Dim objCurrentImage As Bitmap
    Dim blnChangedImage As Boolean = False ' set true when image is resized.  check on exit
    Dim enmImageFormat As ImageFormat
    Dim intFileSize As Long = 0
    Dim dblOriginalSize As Double

    Public Sub SetImage(argImage As Bitmap, argImageFormat As ImageFormat)

        ' argImage is the original image
        If Not argImage Is Nothing Then
            objOriginalImage = argImage
            ' Until a resize happens, current and original are the same object, so GetImage
            ' returns the caller's own bitmap.
            objCurrentImage = argImage
            enmImageFormat = argImageFormat
            blnChangedImage = False
            ' Measured once here as the baseline for the first scale estimate, using the same
            ' format the resized copies are measured in.
            dblOriginalSize = ComputeFileSize(objOriginalImage)
        End If

    End Sub

    Public Function GetImage() As Bitmap
        ' return the image (it may have been resized)
        Return objCurrentImage
    End Function

    Private Sub ImageResize_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' initialize things
        ShowSize()
        txtDesiredSize.Focus()

    End Sub

    Private Sub ShowSize()
        ' compute and display the computed file size
        If objCurrentImage Is Nothing Then
            intFileSize = 0
        Else
            intFileSize = ComputeFileSize(objCurrentImage)
        End If

        ' Bytes are shown as kb using 1000, e.g. 123456 bytes shows as "123.5".
        txtCurrentSize.Text = ConvertDoubleToString(intFileSize / 1000, "#0.0")

    End Sub

    Private Function ComputeFileSize(objImage As Bitmap) As Long
        ' compute the file size by saving the image to memory
        If objImage Is Nothing Then
            Return 0
        End If
        Try
            Dim ms As MemoryStream = New MemoryStream
            ' Encoding in the target format gives the size a saved file would really have.
            ' enmImageFormat must be set by SetImage first.
            objImage.Save(ms, enmImageFormat)
            ms.Close()
            ' ToArray still works after a MemoryStream is closed.
            Return ms.ToArray.Length
        Catch ex As Exception
            Exceptions("ImageResize.ComputeFileSize exception: " & Err.Description, True)
            Return 0
        End Try
    End Function

    Private Sub btnChangeSize_Click(sender As Object, e As EventArgs) Handles btnChangeSize.Click
        ' change the size of the image.  objCurrentImage is the current image (might be the same as original)
        ' objOriginalImage is never modified and contains the original size image


        Dim strSize As String = txtDesiredSize.Text.Trim
        Dim dblSize As Double
        Try
            dblSize = ConvertStringToDouble(strSize, "ChangeImageSize")
            ' If parsing throws, dblSize stays 0 and the range check below rejects it. The
            ' accepted range is 1 kb to 5000 kb.
            dblSize = dblSize * 1000 ' convert to bytes
        Catch ex As Exception
        End Try

        ' didn't parse
        If dblSize < 1000 Or dblSize > 5000000 Then
            ' If the target size is small, then the bitmap creation fails on size < 0
            MsgBox("The specified file size is not valid: " & strSize)
            Return
        End If

        Me.Cursor = Cursors.WaitCursor
        Dim dblCurrentSize As Double = intFileSize ' starting size
        Dim dblScale As Double
        Dim dblLow As Double
        Dim dblHi As Double

        '  for JPG, the quality is determined by the compression ratio.
        ' obviously, higher compression results in a smaller file size but at the cost of
        ' reducing the image quality. We use an iterative approach here to determine which
        ' scaling factor results in a size nearest the desired.  This works well down to
        ' small file sizes.  The image quality suffers of course.

        '  for PNG, the compression is lossless.


        ' first estimate of scaling factor
        dblScale = Math.Sqrt(dblSize / dblOriginalSize)
        ' Encoded size roughly follows pixel area, hence the square root above. For example, a
        ' 400000-byte original with a 100000-byte target gives a scale of 0.5. The search range is
        ' half to double that estimate.
        dblLow = dblScale / 2
        dblHi = dblScale * 2


        ' This is a bisection of at most 11 passes. It stops early when the result is within 50
        ' bytes. Otherwise the last attempt is kept, and it may be above or below the target.
        For i As Integer = 0 To 10
            Dim NewSize As Size = New Size(CInt(objOriginalImage.Width * dblScale), CInt(objOriginalImage.Height * dblScale))
            Dim objPreviousImage As Bitmap = objCurrentImage
            objCurrentImage = ResizeImage(objOriginalImage, NewSize, True)
            If objPreviousImage IsNot Nothing AndAlso objPreviousImage IsNot objOriginalImage AndAlso objPreviousImage IsNot objCurrentImage Then
                objPreviousImage.Dispose()
            End If
            dblCurrentSize = ComputeFileSize(objCurrentImage)

            If Math.Abs(dblCurrentSize - dblSize) < 50 Then
                Exit For
            End If

            ' Below target means the scale may grow, so the lower bound moves up.
            If dblCurrentSize < dblSize Then
                dblLow = dblScale
            Else
                dblHi = dblScale
            End If

            dblScale = (dblLow + dblHi) * 0.5
        Next

        Me.Cursor = Cursors.Default
        ' Marks an unsaved result so that Cancel and closing the window ask before discarding it.
        blnChangedImage = True
        ShowSize()

    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' exit with the current image used
        If blnChangedImage Then
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            ' Cleared before Close so that FormClosing does not prompt.
            blnChangedImage = False  ' clear flag so exit handler won't ask about exiting
        Else
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        End If

        Me.Close()

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' exit without saving changes
        If blnChangedImage Then
            If vbYes = MsgBox("Cancel and discard changes?", MsgBoxStyle.YesNo) Then
                ' clear flag so exit handler won't ask about exiting
                blnChangedImage = False
            Else
                Return
            End If
        End If

        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()

    End Sub

    ''' <summary>
    ''' Runs for Save, Cancel and the window's close box alike. Only the flag decides whether to
    ''' ask.
    ''' </summary>
    Private Sub ImageResize_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' check that they meant to close with changes made
        If blnChangedImage Then
            If vbNo = MsgBox("You resized the image.  Do you want to exit and discard the changes?", MsgBoxStyle.YesNo) Then
                e.Cancel = True
            End If
        End If
    End Sub
End Class
