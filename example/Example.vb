' Example caller: prints what the library finds for the watch address on the command line.
Module Example

    Sub Main(args As String())
        Dim downloader As New VideoDownloader()
        Dim title As String = "", thumbnail As String = "", address As String = "", type As String = ""
        Dim size As Integer

        ' GetVideoTitle and the calls below fill their ByRef arguments, so args(0) must be
        ' present; with no command-line argument it throws IndexOutOfRangeException.
        downloader.GetVideoTitle(args(0), title)
        Dim fileName As String = title
        ' The copy is cleaned in place, so title keeps its original text for the first line
        ' printed.
        downloader.RemoveInvalidCharacters(fileName)
        downloader.GetPreviewThumbnail(args(0), thumbnail)
        downloader.MakeDownloadURL(args(0), address, type, size)

        Console.WriteLine("Title: " & title)
        ' MakeDownloadURL sets type to an extension such as ".flv", which completes the file name.
        Console.WriteLine("File name: " & fileName & type)
        Console.WriteLine("Thumbnail: " & thumbnail)
        Console.WriteLine("Download: " & address & " (" & type & ", " & size & " bytes)")
        ' Closes the video response that MakeDownloadURL left open, so it runs last.
        downloader.Cleanup()
    End Sub

End Module
