Imports System.IO
Imports System.Xml
Imports VelveTra.SystemSettings
Imports Xunit

' SYS-21: feedback with an attached file goes to the feedback service (the stand-in).
Public Class FeedbackTests
    Inherits StandInTest

    <Fact>
    Public Sub SYS21_FeedbackArrivesWithItsAttachment()
        ' The file name is random so parallel runs never share an attachment, and only its file
        ' name, not the temp path, is expected back in the stored entry.
        Dim attachment As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".log")
        ' VB array bounds are inclusive, so this is 3001 bytes; the fixed seed 5 makes the content
        ' repeatable for the byte-for-byte comparison below.
        Dim bytes(3000) As Byte
        Call New Random(5).NextBytes(bytes)
        File.WriteAllBytes(attachment, bytes)
        ' Entries are numbered folders, so counting the existing ones gives the name of the next
        ' one: with two present, this send lands in feedback3.
        Dim before As Integer = If(Directory.Exists(StandIn.FeedbackFolder), Directory.GetDirectories(StandIn.FeedbackFolder).Length, 0)

        ' The trailing slash is trimmed so the send must work with a bare base URL.
        Dim feedback As New UserFeedback(StandIn.FeedbackUrl.TrimEnd("/"c))
        Assert.True(feedback.SendFeedback("Ann", "Steel Ltd", 2, "9.1", "9.0", "Nesting is slow", 4, 17, attachment))

        Dim entry As String = Path.Combine(StandIn.FeedbackFolder, "feedback" & (before + 1))
        Dim fields As New XmlDocument
        fields.Load(Path.Combine(entry, "feedback.xml"))
        ' The nine values come back in argument order, numbers as text, ending with the
        ' attachment's bare file name.
        Assert.Equal({"Ann", "Steel Ltd", "2", "9.1", "9.0", "Nesting is slow", "4", "17", Path.GetFileName(attachment)},
                     fields.DocumentElement.ChildNodes.Cast(Of XmlNode)().Select(Function(n) n.InnerText).ToArray())
        Assert.Equal(bytes, File.ReadAllBytes(Path.Combine(entry, Path.GetFileName(attachment))))
        Assert.True(New CustomerFeedbackWS.CustomerFeedback() With {.Url = StandIn.FeedbackUrl & "CustomerService.asmx"}.TestConnection())
    End Sub

    <Fact>
    Public Sub SYS21_MissingAttachmentIsReported()
        Dim feedback As New UserFeedback(StandIn.FeedbackUrl)
        ' A missing attachment makes the send fail with False rather than throw.
        Assert.False(feedback.SendFeedback("Ann", "Steel Ltd", 2, "9.1", "9.0", "x", 4, 17, "/no/such/file.log"))
        ' The error text must name the missing file.
        Assert.Contains("file.log", feedback.m_strError)
    End Sub

End Class
