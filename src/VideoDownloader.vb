' Scrapes a video page for a direct download address with its file type and size, reads the page
' title, builds a thumbnail address, and strips characters from a title string. The two
' page-reading methods share the request, response and source fields and start by calling Cleanup,
' which aborts or closes whatever an earlier call left open, so one instance can serve only one
' call at a time. Failure comes back through ByRef outputs: an empty type from MakeDownloadURL and
' the text Error from GetVideoTitle.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web

Public Class VideoDownloader

    ''' <summary>
    ''' The first request and response pair reads the page in both MakeDownloadURL and
    ''' GetVideoTitle; the second pair is used only to probe the extracted video address.
    ''' </summary>
    Dim request As HttpWebRequest
    Dim response As HttpWebResponse
    Dim request2 As HttpWebRequest
    Dim response2 As HttpWebResponse
    Dim source As String
    ''' <summary>
    ''' Pass counter for the GetVideoTitle loop, set back to zero at the start of each call.
    ''' </summary>
    Dim strike As Int32 = 0

#Region "Make Download URL"

    ''' <summary>
    ''' Paths that report failure set type to an empty string. If the page has no video_id marker,
    ''' the sub returns without touching type, outputurl or size, so callers should pass in an empty
    ''' type. On success, outputurl holds the extracted address and size holds the length the server
    ''' reported.
    ''' </summary>
    Public Sub MakeDownloadURL(ByVal inputurl As String, ByRef outputurl As String, Optional ByRef type As String = "", Optional ByRef size As Integer = 0)

        Cleanup()

        Try
            request = DirectCast(WebRequest.Create(inputurl), HttpWebRequest)
        Catch
            type = ""
            Exit Sub
        End Try

        Try
            response = DirectCast(request.GetResponse(), HttpWebResponse)
        Catch
            type = ""
            Exit Sub
        End Try

        ' Encoding.Default is the machine's code page, so how non-ASCII page text is read depends
        ' on the system.
        source = (New StreamReader(response.GetResponseStream, Encoding.Default)).ReadToEnd

        If source.IndexOf("video_id") > -1 Then

            Dim vidurl As String = source

            If vidurl.Contains("&fmt_url_map=") Then
                Try
                    ' Index 1 is the text after the first marker, up to any repeat of it; if the
                    ' split throws, the Catch leaves vidurl as the whole page.
                    vidurl = Regex.Split(vidurl, "&fmt_url_map=")(1)
                Catch
                End Try
            ElseIf vidurl.Contains("""fmt_url_map"": """) Then
                Try
                    vidurl = Regex.Split(vidurl, """fmt_url_map"": """)(1)
                Catch
                End Try
            Else
                type = ""
                Exit Sub
            End If

            vidurl = HttpUtility.UrlDecode(vidurl)
            vidurl = vidurl.Replace("%2C", ",")
            ' Splitting on the scheme keeps the piece between its first and second occurrences,
            ' say A,. The next line puts the scheme back in front, and the cut at the last comma
            ' leaves the scheme followed by A. This assumes at least two scheme occurrences and a
            ' comma; otherwise the call throws.
            vidurl = Regex.Split(vidurl, "http://")(1)
            vidurl = vidurl.Insert(0, "http://")
            vidurl = vidurl.Replace("|", "")
            vidurl = vidurl.Remove(vidurl.LastIndexOf(","), vidurl.Length - vidurl.LastIndexOf(","))

            If vidurl.Chars(vidurl.Length - 1) = "C" Then
                vidurl = vidurl.Remove(vidurl.Length - 1, 1)
            End If

            If vidurl.Contains("rv.2.rating") Then
                ' The address ends before the first quote-comma pair.
                Dim pos As Int32 = vidurl.IndexOf(""",")
                ' This assumes the pair is present, because IndexOf returns -1 otherwise and
                ' Remove then throws.
                vidurl = vidurl.Remove(pos, vidurl.Length - pos)
            End If

            ' Closes the page response before the probe; response2, opened below, stays open after
            ' return until Cleanup runs again.
            Cleanup()

            Try
                request2 = DirectCast(WebRequest.Create(vidurl), HttpWebRequest)
            Catch
                type = ""
                Exit Sub
            End Try

            ' Only the response headers are used: the content type picks the extension and
            ' ContentLength gives the size, which is -1 when no length is sent; CInt throws for
            ' lengths above Integer.MaxValue.
            response2 = DirectCast(request2.GetResponse(), HttpWebResponse)

            If response2.ContentType = "video/x-flv" Then
                type = ".flv"
                outputurl = vidurl
                size = CInt(response2.ContentLength)
            ElseIf response2.ContentType = "video/mp4" Then
                type = ".mp4"
                outputurl = vidurl
                size = CInt(response2.ContentLength)
            Else
                ' Any other content type, such as an HTML page, clears both outputs.
                type = ""
                outputurl = ""
                Exit Sub
            End If

        End If

    End Sub

#End Region

#Region "Get Video Title"

    ''' <summary>
    ''' Title becomes Error on a failed request, a failed extraction, a missing title, the generic
    ''' page title, or a second pass.
    ''' </summary>
    Public Sub GetVideoTitle(ByVal URL As String, ByRef title As String)

        ' Set default variables
        title = "<html lang="
        ' Seeding title with the marker makes the loop run at least once.
        strike = 0

        ' Style-checking
        While title.Contains("<html lang=")

            ' Increment strike counter
            strike = strike + 1

            ' Use the watch page address
            URL = URL.Replace("http://www.youtube.com/v/", "http://www.youtube.com/watch?v=")

            ' Cleanup web request
            Cleanup()

            ' Create new web request
            request = DirectCast(WebRequest.Create(URL), HttpWebRequest)

            ' Get web request response
            Try
                response = DirectCast(request.GetResponse(), HttpWebResponse)
            Catch
                ' If response fails then exit
                title = "Error"
                Exit Sub
            End Try

            ' Read page echo
            source = (New StreamReader(response.GetResponseStream, Encoding.Default)).ReadToEnd
            ' Create new string
            Dim vidtitle As String = source

            ' Try retrieval of title
            Try
                ' Test style-1
                If vidtitle.Contains("meta name=""title""") = True Then
                    ' Trim down to title location
                    vidtitle = Regex.Split(vidtitle, "<meta name=""title""")(1)
                    ' Extract title alone
                    Dim tail As Integer = vidtitle.IndexOf(">")
                    ' For example, text starting ` content="My Clip">` is cut at the first > to `
                    ' content="My Clip"`. Quote entities then become quotes, and the content="
                    ' prefix and the remaining quotes are dropped, leaving " My Clip", whose
                    ' leading space is removed after the loop.
                    vidtitle = vidtitle.Remove(tail, vidtitle.Length - tail)
                    vidtitle = vidtitle.Replace("&quot;", Chr(34))
                    vidtitle = vidtitle.Replace("content=""", "")
                    vidtitle = vidtitle.Replace(Chr(34), "")
                    title = vidtitle
                    ' Exit Try skips the title-tag fallback but still reaches the strike check
                    ' below.
                    Exit Try
                End If

                ' Test style-2
                If vidtitle.Contains("<title>") = True Then
                    ' Takes the text between the first pair of title tags. Tabs and line breaks
                    ' are deleted rather than replaced, so words on separate lines run together.
                    vidtitle = Regex.Split(vidtitle, "<title>")(1)
                    vidtitle = Regex.Split(vidtitle, "</title>")(0)
                    vidtitle = vidtitle.Replace(vbTab, "")
                    vidtitle = vidtitle.Replace(vbCr, "")
                    vidtitle = vidtitle.Replace(vbLf, "")
                    vidtitle = vidtitle.Replace("YouTube- ", "")
                    title = vidtitle
                    If vidtitle.Contains("Broadcast Yourself") Then
                        ' Generic title was returned therefore fail
                        title = "Error"
                        Exit Sub
                    End If
                Else
                    'No retrieval point found therefore fail
                    title = "Error"
                    Exit Sub
                End If

            Catch
                ' Exception thrown on extraction therefore fail
                title = "Error"
                Exit Sub
            End Try

            ' Reached only after a successful extraction, so the loop ends either once the marker
            ' is gone from title or on the second pass, where the result is Error whatever was
            ' found.
            If strike = 2 Then
                ' Second strike therefore mark fail
                title = "Error"
                Exit While
            End If

        End While

        ' Strips leading spaces, such as the one the meta-tag path leaves; the empty check guards
        ' Chars(0) when a blank title tag yields an empty title.
        While title <> "" AndAlso title.Chars(0) = " "
            title = title.Remove(0, 1)
        End While

    End Sub

#End Region

#Region "Get Preview Thumbnail"

    Public Sub GetPreviewThumbnail(ByVal URL As String, ByRef PictureURL As String)

        ' Only the watch-page prefix is removed, so a bare id and a watch address give the same
        ' image address; any other address form, or query text after the id, lands in the path
        ' unchanged.
        PictureURL = "http://i1.ytimg.com/vi/" & URL.Replace("http://www.youtube.com/watch?v=", "") & "/default.jpg"

    End Sub

#End Region

#Region "Remove Invalid Characters"

    ''' <summary>
    ''' Each listed character is deleted, not replaced, so a title such as A: B? becomes A B. The
    ''' Contains tests only skip needless Replace calls; the result would be the same without them.
    ''' </summary>
    Public Sub RemoveInvalidCharacters(ByRef videotitle As String)

        '######### REMOVE EMOTES ############
        If videotitle.Contains("â™¥") = True Then videotitle = videotitle.Replace("â™¥", "")
        ' The entity's semicolon is removed a few lines below, so &amp; disappears entirely.
        If videotitle.Contains("&amp") = True Then videotitle = videotitle.Replace("&amp", "")

        '######### REMOVE UNNAMEABLES ############
        If videotitle.Contains(":") Then videotitle = videotitle.Replace(":", "")
        If videotitle.Contains(";") Then videotitle = videotitle.Replace(";", "")
        If videotitle.Contains("+") Then videotitle = videotitle.Replace("+", "")
        If videotitle.Contains("=") Then videotitle = videotitle.Replace("=", "")
        If videotitle.Contains("'") Then videotitle = videotitle.Replace("'", "")
        If videotitle.Contains("[") Then videotitle = videotitle.Replace("[", "")
        If videotitle.Contains("]") Then videotitle = videotitle.Replace("]", "")
        If videotitle.Contains("{") Then videotitle = videotitle.Replace("{", "")
        If videotitle.Contains("}") Then videotitle = videotitle.Replace("}", "")
        If videotitle.Contains("*") Then videotitle = videotitle.Replace("*", "")
        If videotitle.Contains("?") Then videotitle = videotitle.Replace("?", "")
        If videotitle.Contains("<") Then videotitle = videotitle.Replace("<", "")
        If videotitle.Contains(">") Then videotitle = videotitle.Replace(">", "")
        If videotitle.Contains("^") Then videotitle = videotitle.Replace("^", "")
        If videotitle.Contains("|") Then videotitle = videotitle.Replace("|", "")
        If videotitle.Contains("/") Then videotitle = videotitle.Replace("/", "")
        If videotitle.Contains("\") Then videotitle = videotitle.Replace("\", "")
        If videotitle.Contains("\\") Then videotitle = videotitle.Replace("\\", "")

        ' Remove unneeded characters
        If videotitle.Contains(".") Then
            videotitle = videotitle.Replace(".", "")
        End If

        If videotitle.Contains(",") Then
            videotitle = videotitle.Replace(",", "")
        End If

        If videotitle.Contains(Chr(34)) Then
            videotitle = videotitle.Replace(Chr(34), "")
        End If

        If videotitle.Contains("@") Then
            videotitle = videotitle.Replace("@", "")
        End If

        If videotitle.Contains("¬") Then
            videotitle = videotitle.Replace("¬", "")
        End If

        If videotitle.Contains("£") Then
            videotitle = videotitle.Replace("£", "")
        End If

        If videotitle.Contains("$") Then
            videotitle = videotitle.Replace("$", "")
        End If

        If videotitle.Contains("%") Then
            videotitle = videotitle.Replace("%", "")
        End If

        If videotitle.Contains("^") Then
            videotitle = videotitle.Replace("^", "")
        End If

        If videotitle.Contains("!") Then
            videotitle = videotitle.Replace("!", "")
        End If

        If videotitle.Contains("?") Then
            videotitle = videotitle.Replace("?", "")
        End If

        If videotitle.Contains("#") Then
            videotitle = videotitle.Replace("#", "")
        End If

    End Sub

#End Region

#Region "Cleanup"

    ''' <summary>
    ''' Each abort or close has its own Try, so a failure on one object does not stop the rest. The
    ''' fields keep their old objects afterward, so later calls abort or close them again, and the
    ''' empty Catch blocks absorb any error.
    ''' </summary>
    Public Sub Cleanup()

        If request IsNot Nothing Then
            Try
                request.Abort()
            Catch
            End Try
        End If

        If response IsNot Nothing Then
            Try
                response.Close()
            Catch
            End Try
        End If

        If request2 IsNot Nothing Then
            Try
                request2.Abort()
            Catch
            End Try
        End If

        If response2 IsNot Nothing Then
            Try
                response2.Close()
            Catch
            End Try
        End If

        Try
            source = ""
        Catch
        End Try

    End Sub

#End Region

End Class
