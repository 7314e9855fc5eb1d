''' <summary>
''' Checks ProportionallyResize against the 445x576 page view with a wide, a tall, a small and a
''' grown small source.
''' </summary>
Public Class ImageManipulationTests
    ''' <summary>
    ''' A 1000x500 source is bound by its width, since 445 * 500 = 222500 is at most 576 * 1000;
    ''' that gives 445 wide and 500 * 445 \ 1000 = 222 high.
    ''' </summary>
    <Theory>
    <InlineData(1000, 500, False, 445, 222)>
    <InlineData(500, 1000, False, 288, 576)>
    <InlineData(200, 100, False, 200, 100)>
    <InlineData(200, 100, True, 445, 222)>
    Public Sub ProportionallyResizeFitsTheBoxKeepingTheRatio(ByVal Width As Integer, ByVal Height As Integer, ByVal Grow As Boolean, ByVal ExpectedWidth As Integer, ByVal ExpectedHeight As Integer)
        Dim intWidth As Integer
        Dim intHeight As Integer

        ImageManipulation.ProportionallyResize(Width, Height, 445, 576, intWidth, intHeight, Grow)

        Assert.Equal(ExpectedWidth, intWidth)
        Assert.Equal(ExpectedHeight, intHeight)
    End Sub
End Class
