Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' The job as its users run it: OCRJPG64.exe under mono, on a Jobs row made first.
''' </summary>
Public Class JobTests
    ''' <summary>
    ''' Each test gets a fresh GUID, which names both its Jobs row and its temporary image.
    ''' </summary>
    Private ReadOnly mstrJobGUID As String = Guid.NewGuid().ToString()
    ''' <summary>
    ''' A random catalog id, so hotspot rows left by other runs are unlikely to match the query that
    ''' reads them back.
    ''' </summary>
    Private ReadOnly mintCatalogID As Integer = New Random().Next(1, Integer.MaxValue)

    Public Sub New()
        ' Each test starts from a Queued row at 0 percent; the last test expects to find exactly
        ' this row untouched.
        Query("INSERT INTO Jobs (GUID, Status, StatusPercent) VALUES (@p0, 'Queued', 0)", mstrJobGUID)
    End Sub

    Private Sub RunJob(ByVal ParamArray Arguments As String())
        Dim strExe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OCRJPG64.exe")
        ' Runs the exe under mono and wraps each argument in double quotes, so a path with spaces
        ' stays one argument.
        Using objProcess As Process = Process.Start(New ProcessStartInfo("mono", """" & strExe & """ " & String.Join(" ", Arguments.Select(Function(s) """" & s & """"))) With {.UseShellExecute = False})
            ' Waits at most 300000 ms (five minutes); a job still running by then fails the test.
            Assert.True(objProcess.WaitForExit(300000), "the job did not end")
        End Using
    End Sub

    Private Function JobRow() As DataRow
        ' Rows(0) relies on the row the constructor inserted.
        Return Query("SELECT Status, StatusPercent FROM Jobs WHERE GUID = @p0", mstrJobGUID).Rows(0)
    End Function

    <Fact>
    Public Sub StoresEachParagraphOfThePageAsAHotspot()
        Dim strImage As String = Path.Combine(Path.GetTempPath(), mstrJobGUID & ".jpg")
        ' A white 1200x1600 page with two lines of large text 800 pixels apart, which the test
        ' expects back as two separate hotspots.
        Using objBitmap As New Bitmap(1200, 1600), objGraphics As Graphics = Graphics.FromImage(objBitmap), objFont As New Font("DejaVu Sans", 60)
            objGraphics.Clear(Color.White)
            objGraphics.DrawString("QUICK BROWN FOX", objFont, Brushes.Black, 100, 200)
            objGraphics.DrawString("LAZY SLEEPING DOG", objFont, Brushes.Black, 100, 1000)
            objBitmap.Save(strImage, ImageFormat.Jpeg)
        End Using

        ' The arguments are the job GUID, the image path, the catalog id and page number 3, which
        ' matches the PageNo the hotspot query filters on.
        RunJob(mstrJobGUID, strImage, mintCatalogID, "3")
        File.Delete(strImage)

        Dim objJob As DataRow = JobRow()
        Assert.Equal("Finished", objJob("Status"))
        Assert.Equal(100.0, CDbl(objJob("StatusPercent")))
        Dim objSpots As DataTable = Query("SELECT h.Coordinates, h.Custom_1 FROM CatalogPages p JOIN CatalogHotSpots h ON h.Page_ID = p.ID WHERE p.Catalog_OID = @p0 AND p.PageNo = 3", mintCatalogID)
        ' Custom_1 holds each hotspot's recognised text.
        Dim strTexts = objSpots.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Custom_1"))).ToList()
        Assert.Contains("QUICK BROWN FOX", strTexts)
        Assert.Contains("LAZY SLEEPING DOG", strTexts)

        ' The 1200x1600 page fits the view as 432x576, 6 from the left: the first line starts near
        ' 100 * 432 / 1200 + 6 = 42 across and 200 * 576 / 1600 = 72 down.
        Dim intBox As Integer() = CStr(objSpots.Rows(strTexts.IndexOf("QUICK BROWN FOX"))("Coordinates")).Split(","c).Select(Function(s) CInt(s)).ToArray()
        ' The ranges allow about 10 pixels around 42 and 72 for where the box is drawn; the right
        ' and bottom edges only need to lie past the left and top and inside the view.
        Assert.InRange(intBox(0), 32, 52)
        Assert.InRange(intBox(1), 62, 90)
        Assert.InRange(intBox(2), intBox(0) + 1, 445)
        Assert.InRange(intBox(3), intBox(1) + 1, 576)
    End Sub

    <Fact>
    Public Sub AnImageThatCannotBeReadEndsTheJobAsError()
        ' The job can't read a missing image, yet it is still expected to end the row at 100
        ' percent, as Error.
        RunJob(mstrJobGUID, Path.Combine(Path.GetTempPath(), "no-such-image.jpg"), mintCatalogID)

        Dim objJob As DataRow = JobRow()
        Assert.Equal("Error", objJob("Status"))
        Assert.Equal(100.0, CDbl(objJob("StatusPercent")))
    End Sub

    <Fact>
    Public Sub FewerThanThreeArgumentsLeaveTheJobAsItWas()
        ' With only two arguments the row should keep the Queued status and 0 percent that the
        ' constructor set.
        RunJob(mstrJobGUID, Path.Combine(Path.GetTempPath(), "no-such-image.jpg"))

        Dim objJob As DataRow = JobRow()
        Assert.Equal("Queued", objJob("Status"))
        Assert.Equal(0.0, CDbl(objJob("StatusPercent")))
    End Sub
End Class
