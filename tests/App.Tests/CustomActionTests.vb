' The Visual Basic custom actions, run by the Windows Installer stand-in as the installer runs them.
Public Class CustomActionTests
    Shared ReadOnly App As String = Path.Combine(AppContext.BaseDirectory, "App.exe")

    <Fact>
    Public Sub EncryptPasswordTurnsDbPasswordIntoTheHexOfItsTripleDes()
        Dim output As String = Program("MsiRun.exe", App, "EncryptPassword", "DBPASSWORD=secret")

        ' The same as: printf secret | openssl enc -des-ede3-cbc -K 0102...18 -iv 17320C6960D26C77
        Assert.Contains("ActionResult: Success" & vbLf & "DBPASSWORD=1AC9582560FDDE6E" & vbLf, output)
    End Sub

    <Fact>
    Public Sub UpdateConfigFillsEveryPlaceholder()
        Dim appDir As String = Temp()
        Dim config As String = Path.Combine(appDir, "Talratra.PMM.exe.config")
        File.WriteAllText(config, "{LANGUAGE} {EDITION} {DBTYPE} {LICSERVER} {DBSERVER} {DBDATABASE} {DBAUTHTYPE} {DBUSER} {DBPASSWORD}")

        Dim output As String = Program("MsiRun.exe", App, "UpdateConfig", "APPDIR=" & appDir,
            "LANGUAGE=de", "EDITION=Pro", "DBTYPE=MSSQL", "LICSERVER=lic01", "DBSERVER=db01",
            "DBDATABASE=pmm", "DBAUTHTYPE=SQL", "DBUSER=sa", "DBPASSWORD=1AC9582560FDDE6E")

        Assert.Contains("ActionResult: Success", output)
        Assert.Equal("de Pro MSSQL lic01 db01 pmm SQL sa 1AC9582560FDDE6E", File.ReadAllText(config))
    End Sub

    <Fact>
    Public Sub UpdateConfigFailsWhenTheConfigFileIsMissing()
        Dim output As String = Program("MsiRun.exe", App, "UpdateConfig", "APPDIR=" & Temp())

        Assert.Contains("ActionResult: Failure", output)
    End Sub
End Class
