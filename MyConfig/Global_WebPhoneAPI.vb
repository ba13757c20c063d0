Imports System.Web
Imports System.Xml

Partial Public Class Global_WebPhoneAPI
    ''' <summary>
    ''' The DB classes mirror rows of the two tables named in DB_Tables. The Response classes are
    ''' the shapes serialized back to the client.
    ''' </summary>
    Public Class Structures
        Public Class DB
            Public Class WebPhoneAPI_User
                Public Property GUID As String
                Public Property isActive As Boolean
                Public Property firstname As String
                Public Property lastname As String
                Public Property email As String
                Public Property username As String
                Public Property password As String
                Public Property settings As String
            End Class

            Public Class WebPhoneAPI_UserLog
                Public Property GUID As String
                Public Property UserGUID As String
                Public Property LoginDate As Date
            End Class
        End Class

        Public Class Response
            ''' <summary>
            ''' Carries only the GUID, the active flag and the settings. HandleRequest blanks the
            ''' settings for inactive users.
            ''' </summary>
            Public Class User
                Public Property GUID As String
                Public Property isActive As Boolean
                Public Property settings As String
            End Class

            Public Class SaveSettings
                Public Property saved As Boolean

            End Class
        End Class
    End Class

    Public Class DB_Tables
        Public Const web_phone_api_users As String = "web_phone_api_users"
        Public Const web_phone_api_user_logs As String = "web_phone_api_user_logs"
    End Class

    Public Class Handler

        ''' <summary>
        ''' Doubles each backslash and each single quote so the value can sit between single quotes
        ''' in a SQL condition string. For example, O'Brien becomes O''Brien. Nothing is returned
        ''' unchanged.
        ''' </summary>
        Private Shared Function SqlText(value As String) As String
            If value Is Nothing Then Return value
            Return value.Replace("\", "\\").Replace("'", "''")
        End Function

        ''' <summary>
        ''' Dispatches on the query-string value "type". "save_settings_audio" merges audio device
        ''' nodes from the posted XML into the stored settings of the user with the given guid and
        ''' replies through JSONP. "get_settings" finds a user by username and password and replies
        ''' with plain JSON. Any other type writes nothing.
        ''' </summary>
        Public Shared Sub HandleRequest()
            Dim context = HttpContext.Current
            Dim type = context.Request.QueryString("type")

            Dim u = context.Request.QueryString("u")
            Dim p = context.Request.QueryString("p")
            Dim guid = context.Request.QueryString("guid")
            Dim settings = context.Request.QueryString("settings")

            ' This is the JavaScript variable name for the JSONP reply. ResponseJSONPObject
            ' rejects it unless it is a valid identifier.
            Dim returnObj = context.Request.QueryString("retObj")


            If type = "save_settings_audio" Then

                Dim settingsXml As XmlDocument = Nothing
                Dim newSettings As XmlDocument = Nothing

                ' Get current settings
                Dim settingsXmlString As String = HelpersObnorelPublic.SQL2.SELECT_SCALAR_FROM_TABLE(DB_Tables.web_phone_api_users, "settings", $"GUID='{SqlText(guid)}'", GetType(String))

                ' In VB a Nothing string compares equal to "", so this is true only for a
                ' non-empty value, and a missing settings value skips parsing.
                If settingsXmlString > "" Then
                    ' Stored XML that fails to parse counts as having no stored settings, so the
                    ' new document replaces it further down.
                    Try
                        settingsXml = New XmlDocument
                        settingsXml.LoadXml(settingsXmlString)
                    Catch ex As Exception
                        settingsXml = Nothing
                    End Try

                End If

                ' Get new settings
                If settings > "" Then
                    ' Request.QueryString values are already decoded once, so this is a second
                    ' decode. For example, "%253C" ends up as "<".
                    settings = HttpUtility.UrlDecode(settings)
                    newSettings = New XmlDocument

                    ' New XML that fails to parse leaves newSettings as Nothing, which later makes
                    ' saved False and skips the database write.
                    Try
                        newSettings.LoadXml(settings)

                    Catch ex As Exception
                        newSettings = Nothing
                    End Try


                End If

                ' Merge the audio settings into the current settings
                If settingsXml IsNot Nothing And newSettings IsNot Nothing Then
                    Dim systemNode As XmlNode = settingsXml.SelectSingleNode("root/sip/System")
                    ' If the stored document has no root/sip/System path, the loop walks down from
                    ' the document and creates each missing level. For example, a stored <root/>
                    ' gains <sip><System/></sip>, and systemNode ends on the new System element.
                    If systemNode Is Nothing Then
                        ' no System node stored yet: make root/sip/System for the new audio nodes
                        systemNode = settingsXml
                        For Each name As String In {"root", "sip", "System"}
                            systemNode = If(systemNode.SelectSingleNode(name), systemNode.AppendChild(settingsXml.CreateElement(name)))
                        Next
                    End If
                    ' The stored nodes are looked up only after System is guaranteed to exist, so
                    ' any missing node can be appended to systemNode.
                    Dim inputNode As XmlNode = settingsXml.SelectSingleNode("root/sip/System/InputAudioDeviceName")
                    Dim outputNode As XmlNode = settingsXml.SelectSingleNode("root/sip/System/OutputAudioDeviceName")
                    Dim auxOutputNode As XmlNode = settingsXml.SelectSingleNode("root/sip/System/AuxOutputAudioDeviceName")
                    Dim ringtoneNode As XmlNode = settingsXml.SelectSingleNode("root/sip/System/RingtoneAudioDeviceName")
                    Dim volumeNode As XmlNode = settingsXml.SelectSingleNode("root/sip/System/TargetVolumeSettings")
                    Dim newInputNode As XmlNode = newSettings.SelectSingleNode("root/sip/System/InputAudioDeviceName")
                    Dim newOutputNode As XmlNode = newSettings.SelectSingleNode("root/sip/System/OutputAudioDeviceName")
                    Dim newAuxOutputNode As XmlNode = newSettings.SelectSingleNode("root/sip/System/AuxOutputAudioDeviceName")
                    Dim newRingtoneNode As XmlNode = newSettings.SelectSingleNode("root/sip/System/RingtoneAudioDeviceName")
                    Dim newVolumeNode As XmlNode = newSettings.SelectSingleNode("root/sip/System/TargetVolumeSettings")

                    ' Each of the five audio nodes follows the same rule. If the new XML has the
                    ' node, its InnerXml overwrites the stored node, or is appended as a new
                    ' element under System. Nodes the new XML lacks keep their stored value. For
                    ' example, with stored Input "Mic A", new Input "Mic B" and no new Output,
                    ' Input becomes "Mic B" and Output is unchanged.
                    If newInputNode IsNot Nothing Then
                        If inputNode IsNot Nothing Then
                            inputNode.InnerXml = newInputNode.InnerXml
                        Else
                            Dim inputElement As XmlElement = settingsXml.CreateElement("InputAudioDeviceName")
                            inputElement.InnerXml = newInputNode.InnerXml
                            systemNode.AppendChild(inputElement)
                        End If
                    End If

                    If newOutputNode IsNot Nothing Then
                        If outputNode IsNot Nothing Then
                            outputNode.InnerXml = newOutputNode.InnerXml
                        Else
                            Dim outputElement As XmlElement = settingsXml.CreateElement("OutputAudioDeviceName")
                            outputElement.InnerXml = newOutputNode.InnerXml
                            systemNode.AppendChild(outputElement)
                        End If
                    End If

                    If newAuxOutputNode IsNot Nothing Then
                        If auxOutputNode IsNot Nothing Then
                            auxOutputNode.InnerXml = newAuxOutputNode.InnerXml
                        Else
                            Dim auxOutputElement As XmlElement = settingsXml.CreateElement("AuxOutputAudioDeviceName")
                            auxOutputElement.InnerXml = newAuxOutputNode.InnerXml
                            systemNode.AppendChild(auxOutputElement)
                        End If
                    End If

                    If newRingtoneNode IsNot Nothing Then
                        If ringtoneNode IsNot Nothing Then
                            ringtoneNode.InnerXml = newRingtoneNode.InnerXml
                        Else
                            Dim ringtoneElement As XmlElement = settingsXml.CreateElement("RingtoneAudioDeviceName")
                            ringtoneElement.InnerXml = newRingtoneNode.InnerXml
                            systemNode.AppendChild(ringtoneElement)
                        End If
                    End If

                    If newVolumeNode IsNot Nothing Then
                        If volumeNode IsNot Nothing Then
                            volumeNode.InnerXml = newVolumeNode.InnerXml
                        Else
                            Dim volumeElement As XmlElement = settingsXml.CreateElement("TargetVolumeSettings")
                            volumeElement.InnerXml = newVolumeNode.InnerXml
                            systemNode.AppendChild(volumeElement)
                        End If
                    End If
                ElseIf settingsXml Is Nothing Then
                    ' no settings stored yet (or unreadable ones): the new settings are stored as they are
                    settingsXml = newSettings
                End If

                settings = HelpersObnorelPublic.XML.Converts.IndentXML(settingsXml)
                Dim fields As New List(Of HelpersObnorelPublic.SQL2.FieldValue)
                fields.Add(New HelpersObnorelPublic.SQL2.FieldValue("settings", settings))

                ' AndAlso skips SaveRow entirely when the new settings did not parse, so saved is
                ' False and the row is untouched.
                Dim saved As Boolean = newSettings IsNot Nothing AndAlso HelpersObnorelPublic.SQL2.SaveRow(DB_Tables.web_phone_api_users, fields, "GUID", guid, False)
                Dim response As New Structures.Response.SaveSettings
                response.saved = saved

                ' The save has already happened before this call, so an invalid retObj still
                ' stores the settings but replies with 400.
                ResponseJSONPObject(response, returnObj)

            ElseIf type = "get_settings" Then
                ' Both the username and the password must be non-empty. Otherwise no response body
                ' is written.
                If u > "" And p > "" Then
                    Dim where As New ArrayList
                    where.Add($"username='{SqlText(u)}'")
                    where.Add($"password='{SqlText(p)}'")
                    ' Joins the conditions, for example username='bob' AND password='x'.
                    Dim whereField = HelpersObnorelPublic.Common.ArrayToString(where, " AND ")

                    Dim dr As DataRow = HelpersObnorelPublic.SQL2.SELECT_ROW_FROM_TABLE(DB_Tables.web_phone_api_users, whereField, True)

                    Dim user = HelpersObnorelPublic.Data.DataRowToGeneric(Of Structures.DB.WebPhoneAPI_User)(dr)

                    Dim response As New Structures.Response.User
                    With response
                        .GUID = user.GUID
                        .isActive = user.isActive
                        ' Inactive users get an empty settings string. Their GUID and flag are
                        ' still returned.
                        .settings = IIf(user.isActive, user.settings, "")
                    End With

                    ResponseJSONObject(response)
                End If
            End If

        End Sub

    End Class
End Class
