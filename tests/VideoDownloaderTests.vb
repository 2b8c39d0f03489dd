' Calls VideoDownloader as a caller would, on watch addresses that the proxy setting sends to the
' stand-in video site, started once on stubs/VideoSite/site.
Public Class VideoDownloaderTests
    Implements IDisposable

    Const Watch As String = "http://www.youtube.com/watch?v="
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets a fresh downloader and Dispose
    ''' runs after each one.
    ''' </summary>
    ReadOnly downloader As New VideoDownloader()

    Shared Sub New()
        ' A shared constructor runs once for the class, so the listener binds port 8089 only once.
        VideoSite.Start(IO.Path.Combine(AppContext.BaseDirectory, "site"), 8089)
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:8089")
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        downloader.Cleanup()
    End Sub

    <Theory>
    <InlineData("flvsample", "http://127.0.0.1:8089/flvsample.flv", ".flv", 13)>
    <InlineData("mp4sample", "http://127.0.0.1:8089/mp4sample.mp4", ".mp4", 24)>
    Sub MakeDownloadURL_ReadsEitherMapForm(id As String, url As String, type As String, size As Integer)
        Dim outputurl As String = "", foundType As String = "", foundSize As Integer
        downloader.MakeDownloadURL(Watch & id, outputurl, foundType, foundSize)
        ' Comparing arrays checks all three outputs in one assertion; the size becomes a string so
        ' every element is a String.
        Assert.Equal({url, type, size.ToString}, {outputurl, foundType, foundSize.ToString})
    End Sub

    ' A video address that is no video, a page with no video_id, a page that can't be fetched.
    <Theory>
    <InlineData("notvideo", "", "")>
    <InlineData("removed", "keep", "keep")>
    <InlineData("missing", "keep", "")>
    Sub MakeDownloadURL_Failures(id As String, outputurl As String, type As String)
        ' "keep" shows which outputs a failure leaves alone: notvideo clears both, removed keeps
        ' both, missing clears only the type.
        Dim foundUrl As String = "keep", foundType As String = "keep"
        downloader.MakeDownloadURL(Watch & id, foundUrl, foundType)
        Assert.Equal({outputurl, type}, {foundUrl, foundType})
    End Sub

    <Theory>
    <InlineData(Watch & "flvsample", "Sample Flash Video: Part 1")>
    <InlineData("http://www.youtube.com/v/mp4sample", "Sample MP4 Video")>
    <InlineData(Watch & "blanktitle", "")>
    <InlineData(Watch & "removed", "Error")>
    <InlineData(Watch & "notvideo", "Error")>
    <InlineData(Watch & "missing", "Error")>
    Sub GetVideoTitle_ReadsMetaElseTitleElseError(url As String, expected As String)
        Dim title As String = ""
        downloader.GetVideoTitle(url, title)
        Assert.Equal(expected, title)
    End Sub

    <Fact>
    Sub GetPreviewThumbnail_GivesTheThumbnailAddress()
        Dim pictureUrl As String = ""
        downloader.GetPreviewThumbnail(Watch & "flvsample", pictureUrl)
        Assert.Equal("http://i1.ytimg.com/vi/flvsample/default.jpg", pictureUrl)
    End Sub

    <Fact>
    Sub RemoveInvalidCharacters_StripsTheListedCharacters()
        ' The entity text "&amp" and the three characters after 1 must go as well, leaving only "A
        ' 1".
        Dim title As String = "A:;+='[]{}*?<>^|/\.,""@¬£$%!#&amp 1â™¥"
        downloader.RemoveInvalidCharacters(title)
        Assert.Equal("A 1", title)
    End Sub

    <Fact>
    Sub Cleanup_ClosesTheVideoResponse()
        downloader.MakeDownloadURL(Watch & "flvsample", "")
        ' Reads the private response through reflection, because Cleanup leaves no other trace.
        Dim response2 As HttpWebResponse = GetType(VideoDownloader).GetField("response2", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(downloader)
        downloader.Cleanup()
        Assert.Throws(Of ObjectDisposedException)(Function() response2.GetResponseStream())
    End Sub

End Class
