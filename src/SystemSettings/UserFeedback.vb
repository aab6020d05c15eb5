' Sends user feedback to a web service through the CustomerFeedback client and can attach a file
' read from disk as Base64 text. SendFeedback returns True or False. It clears m_strError at the
' start of each call and stores the exception message there on failure.
Imports VelveTra.CustomerFeedbackWS
Imports System.IO

Namespace SystemSettings
Public Class UserFeedback
    Private m_strURL As String = "http://feedback.example/CustomerService/"
    Private Const SERVICE_URL_ENDPOINT As String = "CustomerService.asmx?op=SendFeedback"
    Public m_strError As String = ""

    Public Sub New(ByVal tstrURL As String)
        m_strURL = tstrURL
        m_strError = ""
    End Sub

    Public Function SendFeedback(ByVal pStrName As String, ByVal pStrCompany As String, ByVal pIntReason As Integer, ByVal pStrClientVersion As String, ByVal pStrServerVersion As String,
            ByVal pStrComments As String, ByVal pIntSystemModule As Integer, ByVal pIntSystemObject As Integer, ByVal pStrAttachment As String) As Boolean

        Dim tblnValueIsSet As Boolean
        Dim objService As CustomerFeedback

        Try
            m_strError = ""

            tblnValueIsSet = False

            Dim tstrAttachmentName As String = ""


            objService = New CustomerFeedback
            ' Appends a slash when the last "/" is not the final character. For example,
            ' "host/svc" has its last slash at 4 and length 8, so it becomes "host/svc/". The
            ' field itself is changed, so later calls find the slash already present.
            If m_strURL.LastIndexOf("/") + 1 < m_strURL.Length Then m_strURL &= "/"
            objService.Url = m_strURL & SERVICE_URL_ENDPOINT

            Dim fi As System.IO.FileInfo
            Dim fs As System.IO.FileStream
            Dim data() As Byte
            Dim tstrAttachment As String = ""

            ' A blank path sends empty attachment and name strings. A Nothing path throws on Trim
            ' and ends in the catch with False. Otherwise the whole file is loaded into one byte
            ' array before encoding.
            If pStrAttachment.Trim <> "" Then
                fi = New System.IO.FileInfo(pStrAttachment)
                tstrAttachmentName = fi.Name
                fs = New System.IO.FileStream(pStrAttachment, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                ReDim data(fs.Length - 1)
                fs.Read(data, 0, CType(fs.Length, Integer))
                tstrAttachment = Convert.ToBase64String(data)
                data = Nothing
                fs.Close()
            End If

            objService.SendFeedback(pStrName, pStrCompany, pIntReason, pStrClientVersion, pStrServerVersion,
                    pStrComments, pIntSystemModule, pIntSystemObject, tstrAttachment, tstrAttachmentName)

            SendFeedback = True

        Catch ex As Exception
            m_strError = ex.Message
            SendFeedback = False
        End Try

    End Function

End Class
End Namespace
