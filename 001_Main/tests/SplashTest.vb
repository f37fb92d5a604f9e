Imports System.Windows.Forms
Imports Xunit

Public Class SplashTest

    <Fact>
    Public Sub ShowsV10BorderlessCentredAndClosesItselfAfterTwoSeconds()
        Dim splash As New Main.Form1
        Dim shownSize As Drawing.Size
        Dim shownLocation As Drawing.Point
        AddHandler splash.Shown, Sub()
                                     shownSize = splash.Size
                                     shownLocation = splash.Location
                                 End Sub
        Dim watch As Stopwatch = Stopwatch.StartNew()
        ' Closes a splash that has not closed itself, so that the test ends.
        Using guard As New Threading.Timer(Sub() splash.BeginInvoke(New Action(AddressOf splash.Close)), Nothing, 10000, Threading.Timeout.Infinite)
            ' Run returns only when the splash closes; the guard's callback runs on a thread-pool
            ' thread, hence BeginInvoke to close the form on its own thread.
            Application.Run(splash)
        End Using
        watch.Stop()

        Dim screen As Drawing.Rectangle = Windows.Forms.Screen.PrimaryScreen.Bounds
        Assert.Equal(New Drawing.Size(500, 251), shownSize)
        Assert.Equal(FormBorderStyle.None, splash.FormBorderStyle)
        ' The bounds allow either rounding of an odd margin: on a 1080-high screen Y may be 414 or
        ' 415, while on a 1920-wide screen X must be 710.
        Assert.InRange(shownLocation.X, (screen.Width - 500) \ 2, (screen.Width - 499) \ 2)
        Assert.InRange(shownLocation.Y, (screen.Height - 251) \ 2, (screen.Height - 250) \ 2)
        Assert.Equal(New Drawing.Size(500, 251), splash.BackgroundImage.Size)
        ' A splash closed only by the ten-second guard exceeds 5000 ms and fails here.
        Assert.InRange(watch.ElapsedMilliseconds, 1900, 5000)
        Assert.True(splash.IsDisposed)
    End Sub

End Class
