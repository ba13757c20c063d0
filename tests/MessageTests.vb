''' <summary>
''' Checks that message.aspx returns the XML of a stored message chosen by type and LCID. Each test
''' inserts its own active row under a fresh GUID and deletes it in Finally, so the shared database
''' is left as before even when an assertion fails.
''' </summary>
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

    <Fact>
    Public Sub MessageFallsBackToEnglishAndFillsTheExpiryOnlyForItsType()
        Dim id = Guid.NewGuid().ToString("N")
        ' Only an English (1033) row exists, so the request for 1036 must fall back to it.
        Exec("INSERT INTO ninja_messages (GUID, messageType, LCID, messageXML, active, Deleted) VALUES (?, 6, '1033', ?, 1, 0)", id,
             "<Message><MsgTitle Value=""A & B""/><MsgBody Value=""until %LICENCE_EXPIRE%""/></Message>")
        Try
            Dim r = GetPage("message.aspx?type=6&lcid=1036&expires=2027-01-31")
            ' The body is the stored XML with & escaped and the placeholder replaced by the
            ' expires value.
            Assert.Equal("<Message><MsgTitle Value=""A &amp; B""/><MsgBody Value=""until 2027-01-31""/></Message>", r.Body)
            Assert.Equal("text/xml", r.Headers("Content-Type"))
            Assert.Contains("filename=message.xml", r.Headers("Content-Disposition"))
            Assert.Contains("until %LICENCE_EXPIRE%", GetPage("message.aspx?" & id).Body)
        Finally
            Exec("DELETE FROM ninja_messages WHERE GUID = ?", id)
        End Try
        ' Once the row is deleted, the same request answers an empty body.
        Assert.Equal("", GetPage("message.aspx?type=6&lcid=1036").Body)
    End Sub
End Class
