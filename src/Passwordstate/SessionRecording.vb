Namespace Passwordstate

    Public Class SessionRecording

        ''' <summary>
        ''' Stamps EndTime, the time now in sortable format, on the recording with the given ID in
        ''' ~/App_Data/SessionRecordings.xml. An ID with no recording changes nothing.
        ''' </summary>
        Public Shared Sub EndSessionRecording(ByVal SessionRecordingID As String)
            Dim fileName As String = HttpContext.Current.Server.MapPath("~/App_Data/SessionRecordings.xml")
            Dim recordings As XDocument = XDocument.Load(fileName)
            Dim recording As XElement = recordings.Root.Elements("SessionRecording").FirstOrDefault(
                Function(element As XElement) element.@SessionRecordingID = SessionRecordingID)
            If recording IsNot Nothing Then
                recording.SetAttributeValue("EndTime", DateTime.Now.ToString("s"))
                recordings.Save(fileName)
            End If
        End Sub

    End Class

End Namespace
