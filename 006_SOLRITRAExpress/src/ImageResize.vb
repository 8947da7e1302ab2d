Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' Holds the untouched source bitmap and the latest resized candidate. Every resize starts from
''' objOriginalImage, so repeated Change Size clicks never resize an already resized image.
''' </summary>
Public Class ImageResize
    Private objOriginalImage As Bitmap
    Private objCurrentImage As Bitmap
    ''' <summary>
    ''' Set after a resize and cleared on Save or on a confirmed Cancel; FormClosing reads it to
    ''' decide whether to ask before discarding.
    ''' </summary>
    Private blnChangedImage As Boolean = False
    Private enmImageFormat As Imaging.ImageFormat
    ''' <summary>
    ''' Byte count of the current image as encoded in enmImageFormat, refreshed by ShowSize.
    ''' </summary>
    Private intFileSize As Long = 0
    Private dblOriginalSize As Double

    ''' <summary>
    ''' Must be called before the dialog is shown; a Nothing image is ignored and leaves the
    ''' previous state. The format is assigned before ComputeFileSize because the size is measured
    ''' by encoding in that format.
    ''' </summary>
    Public Sub SetImage(ByVal argImage As Bitmap, ByVal argImageFormat As ImageFormat)
        If argImage Is Nothing Then
            Exit Sub
        End If
        objOriginalImage = argImage
        objCurrentImage = argImage
        enmImageFormat = argImageFormat
        blnChangedImage = False

        dblOriginalSize = ComputeFileSize(objOriginalImage)
    End Sub

    ''' <summary>
    ''' Returns the resized bitmap after a resize, or the same bitmap passed to SetImage if no
    ''' resize happened.
    ''' </summary>
    Public Function GetImage() As Bitmap
        GetImage = objCurrentImage
    End Function

    Private Sub ImageResize_Load(sender As Object, e As EventArgs) Handles Me.Load
        ShowSize()
        txtDesiredSize.Focus()
    End Sub

    ''' <summary>
    ''' Shows bytes divided by 1000 with one decimal, so 61234 bytes displays as 61.2.
    ''' </summary>
    Private Sub ShowSize()
        If objCurrentImage Is Nothing Then
            intFileSize = 0
        Else
            intFileSize = ComputeFileSize(objCurrentImage)
        End If
        txtCurrentSize.Text = ConvertDoubleToString(intFileSize / 1000, "#0.0")
    End Sub

    ''' <summary>
    ''' Measures size by encoding the bitmap into a memory stream and counting its bytes; any
    ''' encoding error is logged and reported as 0.
    ''' </summary>
    Private Function ComputeFileSize(ByVal objImage As Bitmap) As Long
        If objImage Is Nothing Then
            Return 0
        End If

        Try
            Using objMemoryStream = New MemoryStream()
                objImage.Save(objMemoryStream, enmImageFormat)
                Return objMemoryStream.ToArray().Length
            End Using
        Catch
            Exceptions("ImageResize.ComputeFileSize exception: " & Err.Description, True)
            Return 0
        End Try
    End Function

    Private Sub btnChangeSize_Click(sender As Object, e As EventArgs) Handles btnChangeSize.Click
        Dim dblDesiredSize, dblRound1, dblLowFactor, dblHighFactor, dblNextFactor, dblNextSize As Double
        Dim strDesiredSize As String = txtDesiredSize.Text.Trim
        Dim objNewSize As Size

        Try
            ' If the conversion throws, dblDesiredSize keeps its initial 0 and the range check
            ' below rejects the input.
            dblDesiredSize = ConvertStringToDouble(strDesiredSize, "ChangeImageSize")
            dblDesiredSize = dblDesiredSize * 1000
        Catch ex As Exception
        End Try
        ' Accepts 1 to 5000 kb, compared in bytes after the multiplication above.
        If dblDesiredSize < 1000 Or dblDesiredSize > 5000000 Then
            MsgBox("The specified file size is not valid: " & strDesiredSize)
            Exit Sub
        End If

        Cursor = Cursors.WaitCursor
        dblNextSize = intFileSize

        'Using a binary search, find a pixel resize factor that gets the size close to the desired number
        dblNextFactor = Math.Sqrt(dblDesiredSize / dblOriginalSize)
        ' The start factor is a square root because it scales both width and height, so the pixel
        ' count changes by its square: wanting 60000 of 240000 bytes gives 0.5, bracketed by 0.25
        ' and 1.0.
        dblLowFactor = dblNextFactor / 2.0
        dblHighFactor = 2.0 * dblNextFactor

        ' Runs at most 11 attempts and stops once within 50 bytes of the target; otherwise the
        ' last attempt is kept. Each miss moves one bound to the tried factor and retries at the
        ' midpoint, so 0.5 being too large gives 0.375 next.
        For intIndex = 0 To 10
            ' The Double products are narrowed to Integer pixel dimensions when the Size is built.
            objNewSize = New Size(objOriginalImage.Width * dblNextFactor, objOriginalImage.Height * dblNextFactor)
            Dim objResized As Bitmap = Globals.ResizeImage(objOriginalImage, objNewSize, True)
            If objResized Is Nothing Then
                Cursor = Cursors.Default
                MessageBox.Show("Unable to resize this image", "Resize error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
            If objCurrentImage IsNot objOriginalImage AndAlso objCurrentImage IsNot Nothing Then
                objCurrentImage.Dispose()
            End If
            objCurrentImage = objResized
            dblNextSize = ComputeFileSize(objCurrentImage)
            dblRound1 = Math.Abs(dblNextSize - dblDesiredSize)
            If dblRound1 < 50 Then
                Exit For
            End If
            If dblNextSize < dblDesiredSize Then
                dblLowFactor = dblNextFactor
            Else
                dblHighFactor = dblNextFactor
            End If
            dblNextFactor = 0.5 * (dblLowFactor + dblHighFactor)
        Next
        Cursor = Cursors.Default

        ' Marked as changed even when the loop ends without reaching the 50-byte tolerance;
        ' ShowSize then shows the size actually reached.
        blnChangedImage = True
        ShowSize()
    End Sub

    ''' <summary>
    ''' Clearing the flag before Close stops FormClosing from asking again; without a resize the
    ''' dialog returns Cancel.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If blnChangedImage Then
            DialogResult = Windows.Forms.DialogResult.OK
            blnChangedImage = False
        Else
            DialogResult = Windows.Forms.DialogResult.Cancel
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Asks only when a resize exists; answering No keeps the dialog open with the resized image.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        If blnChangedImage Then
            If MsgBox("Cancel and discard changes?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                blnChangedImage = False
            Else
                Exit Sub
            End If
        End If
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Covers closing by other means, such as the title bar close box; cancelling the close keeps
    ''' the resized image.
    ''' </summary>
    Private Sub ImageResize_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If blnChangedImage Then
            If MsgBox("You resized the image.  Do you want to exit and discard the changes?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                e.Cancel = True
            End If
        End If
    End Sub
End Class
