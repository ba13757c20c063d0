Public Class MessageTests
    <Fact>
    Public Sub MessageByTypeShowsTheStoredMessage()
        Dim id = Guid.NewGuid().ToString("N")
        Dim xml = "<Message><MsgTitle Value=""Title" & id & """/><MsgBody Value=""Body" & id & """/></Message>"
        Exec("INSERT INTO ninja_messages (GUID, messageType, LCID, messageXML, active, Deleted) VALUES (?, ?, ?, ?, 1, 0)", id, 8, "1031", xml)
        Try
            Dim r = GetPage("message.aspx?type=8&lcid=1031")
            Assert.Equal(200, r.Status)
            Assert.Contains(xml, r.Body)
        Finally
            Exec("DELETE FROM ninja_messages WHERE GUID = ?", id)
        End Try
    End Sub
End Class
