Imports System.Drawing

''' <summary>
''' Image sizes, for fitting a page into the 445x576 page view.
''' </summary>
Public Module ImageManipulation
    Public Structure ImageInfo
        Public Width As Integer
        Public Height As Integer
    End Structure

    ''' <summary>
    ''' The pixel size of an image file.
    ''' </summary>
    Public Function ImageSize(ByVal FileName As String) As ImageInfo
        Using objImage As Image = Image.FromFile(FileName)
            Return New ImageInfo With {.Width = objImage.Width, .Height = objImage.Height}
        End Using
    End Function

    ''' <summary>
    ''' Returns in NewWidth and NewHeight the largest size with the source's proportions that fits
    ''' in MaxWidth x MaxHeight. A source that already fits keeps its size, unless Grow is True.
    ''' </summary>
    Public Sub ProportionallyResize(ByVal Width As Integer, ByVal Height As Integer, ByVal MaxWidth As Integer, ByVal MaxHeight As Integer, ByRef NewWidth As Integer, ByRef NewHeight As Integer, Optional ByVal Grow As Boolean = False)
        If Width <= MaxWidth And Height <= MaxHeight And Not Grow Then
            NewWidth = Width
            NewHeight = Height
        ElseIf CLng(MaxWidth) * Height <= CLng(MaxHeight) * Width Then
            NewWidth = MaxWidth
            NewHeight = CLng(Height) * MaxWidth \ Width
        Else
            NewWidth = CLng(Width) * MaxHeight \ Height
            NewHeight = MaxHeight
        End If
    End Sub
End Module
