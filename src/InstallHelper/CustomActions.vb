Imports Microsoft.Deployment.WindowsInstaller
Imports System
Imports System.IO
Imports System.Text

Namespace InstallHelper
Public Class CustomActions

    <CustomAction()> _
    Public Shared Function EncryptPassword(session As Session) As ActionResult
        ' Reads the DBPASSWORD property and replaces it with its Triple DES ciphertext written as
        ' hex. The action returns Success in every case.
        session.Log("Begin EncryptPassword")

        Dim strPassword As String = session("DBPASSWORD")

        Try
            ' Uses the module's fixed key and IV. For example, a 5-byte password pads to one
            ' 8-byte block, which becomes 16 hex characters.
            strPassword = modEncryption.ByteToHexStr( _
                modEncryption.Encrypt(strPassword, modEncryption.key, modEncryption.iv) _
            )
        Catch e As System.Exception
            ' If anything throws, the value read above is left unchanged and is stored back as is.
            session.Log(e.ToString())
        End Try

        session("DBPASSWORD") = strPassword

        session.Log("End EncryptPassword")
        Return ActionResult.Success
    End Function


    <CustomAction()> _
    Public Shared Function UpdateConfig(session As Session) As ActionResult
        session.Log("Begin UpdateConfig")

        ' Stays Failure unless the config file exists and is rewritten, so a missing file fails
        ' the action without raising an exception.
        Dim res As ActionResult = ActionResult.Failure

        Try
            ' The config file is expected in the folder named by the APPDIR property.
            Dim strConfigFileName As String = Path.Combine(session("APPDIR"), "Talratra.PMM.exe.config")
            session.Log("Config filename: " & strConfigFileName)

            If (File.Exists(strConfigFileName)) Then

                Dim configText As String
                Using configReader As StreamReader = New StreamReader(strConfigFileName, Encoding.UTF8)
                    session.Log("UpdateConfig: Read file...")
                    configText = configReader.ReadToEnd()
                    configReader.Close()
                    session.Log("UpdateConfig: ...read file")
                End Using

                ' Each Replace swaps every occurrence of its placeholder. An unset installer
                ' property reads as an empty string, so its placeholder is simply removed.
                configText = configText.Replace("{LANGUAGE}", session("LANGUAGE"))
                configText = configText.Replace("{EDITION}", session("EDITION"))

                configText = configText.Replace("{DBTYPE}", session("DBTYPE"))
                configText = configText.Replace("{LICSERVER}", session("LICSERVER"))
                configText = configText.Replace("{DBSERVER}", session("DBSERVER"))
                configText = configText.Replace("{DBDATABASE}", session("DBDATABASE"))
                configText = configText.Replace("{DBAUTHTYPE}", session("DBAUTHTYPE"))
                configText = configText.Replace("{DBUSER}", session("DBUSER"))
                ' Inserts whatever DBPASSWORD holds at this point, which is the hex ciphertext
                ' only if EncryptPassword has already replaced it in this session.
                configText = configText.Replace("{DBPASSWORD}", session("DBPASSWORD"))

                ' False makes the writer overwrite the file rather than append to it.
                Using configWriter As StreamWriter = New StreamWriter(strConfigFileName, False, Encoding.UTF8)
                    session.Log("UpdateConfig: Write file...")
                    configWriter.Write(configText)
                    configWriter.Flush()
                    configWriter.Close()
                    session.Log("UpdateConfig: ...write file")
                End Using

                res = ActionResult.Success
            End If
        Catch e As System.Exception
            session.Log(e.ToString())
        End Try

        session.Log("End UpdateConfig")
        Return res
    End Function

End Class
End Namespace
