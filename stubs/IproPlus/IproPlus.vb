' Stand-in for the OCR engine's .NET interop (namespace IproPlus), which can't be had here. It holds
' only the members that OmniPage.ProcessDocument calls and hands recognition on to Debian's
' tesseract (packages tesseract-ocr and tesseract-ocr-eng).
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class Engine
    Public ReadOnly Property Documents As New Documents
    Public ReadOnly Property Converters As New Converters

    Public Sub Init()
    End Sub
End Class

Public Class Documents
    Public Function Add() As Document
        Return New Document
    End Function
End Class

Public Class Converters
    ''' <summary>
    ''' The converter of that name; ConvertResults writes the XML of "Converters.Text.xml".
    ''' </summary>
    Public Function Item(ByVal Name As String) As String
        Return Name
    End Function
End Class

Public Class Document
    Public ReadOnly Property Pages As New List(Of Page)

    ''' <summary>
    ''' Adds one Page for each frame of the image file: one for a JPEG, several for a multi-page
    ''' TIFF. Throws when the file can't be read.
    ''' </summary>
    Public Sub LoadImage(ByVal FileName As String)
        Using objImage As Image = Image.FromFile(FileName)
            For i As Integer = 0 To objImage.GetFrameCount(FrameDimension.Page) - 1
                objImage.SelectActiveFrame(FrameDimension.Page, i)
                Pages.Add(New Page(New Bitmap(objImage)))
            Next
        End Using
    End Sub
End Class

Public Class Page
    Private ReadOnly mobjImage As Bitmap
    ' tesseract's TSV: a header, then a row for the page, each block, paragraph, line and word.
    Private mstrRows As String() = {}

    Friend Sub New(ByVal Image As Bitmap)
        mobjImage = Image
    End Sub

    ''' <summary>
    ''' Runs tesseract on the page and keeps what it found, with the boxes in the page's pixels.
    ''' </summary>
    Public Sub Recognize()
        Dim strImage As String = Path.GetTempFileName()
        Dim objStart As New ProcessStartInfo("tesseract", """" & strImage & """ stdout tsv") With {.UseShellExecute = False, .RedirectStandardOutput = True, .StandardOutputEncoding = Encoding.UTF8}

        mobjImage.Save(strImage, ImageFormat.Png)
        Try
            Using objProcess As Process = Process.Start(objStart)
                mstrRows = objProcess.StandardOutput.ReadToEnd().Split(vbLf)
                objProcess.WaitForExit()
                If objProcess.ExitCode <> 0 Then
                    Throw New IOException("tesseract failed with exit code " & objProcess.ExitCode)
                End If
            End Using
        Finally
            File.Delete(strImage)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the page's results as XML: a theoreticalPage with the page's width and height, then a
    ''' para element (l, t, r, b) a paragraph, holding a ln a line, holding a wd a word. Each word
    ''' but a paragraph's last carries the space that follows it.
    ''' </summary>
    Public Sub ConvertResults(ByVal FileName As String, ByVal Converter As String)
        Dim objXML As New XmlDocument
        Dim objRoot As XmlElement = objXML.AppendChild(objXML.CreateElement("document"))
        Dim objPage As XmlElement = objRoot.AppendChild(objXML.CreateElement("theoreticalPage"))
        Dim objPara As XmlElement = Nothing
        Dim objLine As XmlElement = Nothing
        Dim objWord As XmlElement = Nothing

        objPage.SetAttribute("width", mobjImage.Width)
        objPage.SetAttribute("height", mobjImage.Height)

        ' Columns: level, page, block, paragraph, line and word numbers, left, top, width,
        ' height, confidence, text. Levels 3, 4 and 5 are paragraphs, lines and words.
        For Each strRow As String In mstrRows.Skip(1)
            Dim strField As String() = strRow.TrimEnd(vbCr).Split(vbTab)
            If strField.Length < 12 Then Continue For

            Select Case strField(0)
                Case "3"
                    objPara = objRoot.AppendChild(objXML.CreateElement("para"))
                    objPara.SetAttribute("l", strField(6))
                    objPara.SetAttribute("t", strField(7))
                    objPara.SetAttribute("r", CInt(strField(6)) + CInt(strField(8)))
                    objPara.SetAttribute("b", CInt(strField(7)) + CInt(strField(9)))
                    objWord = Nothing
                Case "4"
                    objLine = objPara.AppendChild(objXML.CreateElement("ln"))
                Case "5"
                    If objWord IsNot Nothing Then objWord.InnerText &= " "
                    objWord = objLine.AppendChild(objXML.CreateElement("wd"))
                    objWord.InnerText = strField(11)
            End Select
        Next

        objXML.Save(FileName)
    End Sub
End Class
