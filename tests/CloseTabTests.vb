''' <summary>
''' Runs hosts/closetab.aspx through PageHost and checks four things: the markup, the session
''' timeout, which recordings gain an EndTime, and which key files are deleted; it also runs the
''' page's inline script under Node.js. Site is initialised before Host because shared fields
''' initialise in textual order, and Host's application domain is rooted at Site. Both are created
''' once and shared by every test. EndedRecordings rewrites the recordings file on each call, so no
''' test sees another's EndTime stamps.
''' </summary>
Public Class CloseTabTests

    ''' <summary>
    ''' HostName decodes to a name with a space, so the tab-closing path sees an escaped host;
    ''' recording 7 is the one targeted.
    ''' </summary>
    Private Const Query As String = "HostName=web%2001&SessionRecordingID=7"
    Private Shared ReadOnly Site As String = CreateSite()
    ''' <summary>
    ''' PageHost derives from MarshalByRefObject, so Run executes inside the new application domain
    ''' and only its string results cross back.
    ''' </summary>
    Private Shared ReadOnly Host As PageHost = CType(ApplicationHost.CreateApplicationHost(GetType(PageHost), "/", Site), PageHost)

    ''' <summary>
    ''' A site of its own in the temporary folder, so the tests leave App_Data as it is shipped.
    ''' </summary>
    Private Shared Function CreateSite() As String
        Dim siteDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(Path.Combine(siteDir, "bin"))
        Directory.CreateDirectory(Path.Combine(siteDir, "App_Data"))
        ' Copying the test's assemblies into bin lets the site's application domain load PageHost
        ' and the compiled page.
        For Each assembly As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")
            File.Copy(assembly, Path.Combine(siteDir, "bin", Path.GetFileName(assembly)))
        Next
        Return siteDir
    End Function

    ''' <summary>
    ''' Runs the page on recordings 7, 8 and &lt;script&gt;, and returns ID=EndTime of those that were ended.
    ''' </summary>
    Private Shared Function EndedRecordings(ByVal queryString As String, ByVal recordSessions As String) As String
        Dim fileName As String = Path.Combine(Site, "App_Data", "SessionRecordings.xml")
        ' Recording 8 shows that only the requested ID is touched, and the escaped <script> ID
        ' exists so that a refused ID has a real match to leave alone.
        File.WriteAllText(fileName, "<SessionRecordings><SessionRecording SessionRecordingID=""7"" />" &
            "<SessionRecording SessionRecordingID=""8"" /><SessionRecording SessionRecordingID=""&lt;script&gt;"" /></SessionRecordings>")
        Host.Run(queryString, "InactivityTimeout", "20", "RecordSessions", recordSessions)
        ' Only stamped recordings are listed, so an empty string means nothing was ended.
        Return String.Join(",", From recording In XDocument.Load(fileName).Root.Elements()
                                Where recording.@EndTime IsNot Nothing
                                Select recording.@SessionRecordingID & "=" & recording.@EndTime)
    End Function

    ''' <summary>
    ''' Runs the page's tab-closing script in Node.js on the given location.search, and returns the
    ''' IDs that it passed to parent.closeTabFromIframe.
    ''' </summary>
    Private Shared Function ClosedTabs(ByVal script As String, ByVal search As String) As String
        Dim fileName As String = Path.Combine(Site, "closetab.js")
        ' The fake $ only stores the ready handler, which is invoked after the page script loads;
        ' the fake parent records each ID passed to closeTabFromIframe.
        File.WriteAllText(fileName, "var calls = [], ready, document = {}, window = { location: { search: '" & search & "' } };" & vbLf &
            "var $ = function () { return { ready: function (handler) { ready = handler; } }; };" & vbLf &
            "var parent = { closeTabFromIframe: function (id) { calls.push(id); } };" & vbLf &
            script & vbLf & "ready(); console.log(calls.join());")
        Dim node As Process = Process.Start(New ProcessStartInfo("node", fileName) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Standard output is read to the end before WaitForExit, so a full pipe cannot block Node
        ' while this side waits.
        Dim output As String = node.StandardOutput.ReadToEnd().Trim()
        node.WaitForExit()
        Return output
    End Function

    Private Shared Function NewKeyFile() As String
        Dim fileName As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".key")
        File.WriteAllText(fileName, "key")
        Return fileName
    End Function

    <Fact>
    Public Sub ShowsClosingTabAndTimesTheSessionOut()
        ' The second element is the session Timeout after the page ran, expected to follow
        ' InactivityTimeout.
        Dim result() As String = Host.Run(Query, "InactivityTimeout", "45")
        Assert.Matches("(?s)id=""form1"">.*Closing tab\.\.\..*</form>", result(0))
        Assert.Matches("<link href=""[./]*App_Themes/stylesheet-8000.css"" rel=""stylesheet""", result(0))
        Assert.Contains("<script type=""text/javascript"" src=""/App_JScript/jquery-1.9.1.min.js""></script>", result(0))
        Assert.Equal("45", result(1))
    End Sub

    <Fact>
    Public Sub ScriptAsksTheParentToCloseTheTabOnlyForAHostName()
        Dim output As String = Host.Run(Query, "InactivityTimeout", "20")(0)
        Dim script As String = Regex.Match(output, "<script type=""text/javascript"">(.*?)</script>", RegexOptions.Singleline).Groups(1).Value
        Assert.Equal("7", ClosedTabs(script, "?HostName=web%2001&SessionRecordingID=7"))
        ' An empty HostName must produce no call at all, so an empty output is expected.
        Assert.Equal("", ClosedTabs(script, "?HostName=&SessionRecordingID=7"))
    End Sub

    <Fact>
    Public Sub EndsTheRequestedRecordingAlone()
        ' The anchored pattern allows one entry only: recording 7 with a sortable-format time.
        Assert.Matches("^7=\d{4}-\d\d-\d\dT\d\d:\d\d:\d\d$", EndedRecordings(Query, "True"))
    End Sub

    <Fact>
    Public Sub EndsNoRecordingWhenSessionsAreNotRecordedOrTheIDIsRefused()
        Assert.Equal("", EndedRecordings(Query, "False"))
        ' A recording with this ID does exist, yet none is stamped.
        Assert.Equal("", EndedRecordings("HostName=web%2001&SessionRecordingID=%3Cscript%3E", "True"))
    End Sub

    <Fact>
    Public Sub DeletesTheSessionKeyFileAlone()
        Dim keyFile As String = NewKeyFile()
        Dim otherKeyFile As String = NewKeyFile()
        ' Only the bare file name is stored, matching DeletePrivateKey's lookup in the temporary
        ' folder.
        Host.Run(Query, "InactivityTimeout", "20", "KeyFileName", Path.GetFileName(keyFile))
        Assert.False(File.Exists(keyFile))
        Assert.True(File.Exists(otherKeyFile))
        File.Delete(otherKeyFile)
    End Sub

    <Fact>
    Public Sub DeletesNoKeyFileWithNoKeyFileName()
        Dim keyFile As String = NewKeyFile()
        ' Without KeyFileName the page still renders normally and leaves unrelated key files in
        ' place.
        Assert.Contains("Closing tab...", Host.Run(Query, "InactivityTimeout", "20")(0))
        Assert.True(File.Exists(keyFile))
        File.Delete(keyFile)
    End Sub

End Class
