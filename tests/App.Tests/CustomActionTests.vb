' The Visual Basic custom actions, run by the Windows Installer stand-in as the installer runs them.
Public Class CustomActionTests
    ''' <summary>
    ''' Each test passes this path, the action name and PROPERTY=value pairs to MsiRun.exe, and
    ''' checks the text it prints.
    ''' </summary>
    ReadOnly App As String = Path.Combine(AppContext.BaseDirectory, "App.exe")

    <Fact>
    Public Sub EncryptPasswordTurnsDbPasswordIntoTheHexOfItsTripleDes()
        ' As: printf secret | openssl enc -des-ede3-cbc -K 0102...18 -iv 17320C6960D26C77 | xxd -p
        Assert.EndsWith("ActionResult: Success" & vbLf & "DBPASSWORD=1AF1FB44BE4B2DDD" & vbLf,
            Program("MsiRun.exe", App, "EncryptPassword", "DBPASSWORD=secret"))
    End Sub

    <Fact>
    Public Sub UpdateConfigFillsEveryPlaceholder()
        ' Temp gives each test a new, empty directory, so no config file carries over between
        ' runs.
        Dim appDir As String = Temp()
        Dim config As String = Path.Combine(appDir, "Talratra.PMM.exe.config")
        ' One placeholder per property, separated by spaces, so the exact comparison below shows
        ' each one replaced in place by its own value.
        File.WriteAllText(config, "{LANGUAGE} {EDITION} {DBTYPE} {LICSERVER} {DBSERVER} {DBDATABASE} {DBAUTHTYPE} {DBUSER} {DBPASSWORD}")

        ' DBPASSWORD is given already in the hex form the test above expects, and the comparison
        ' below shows it written unchanged.
        Assert.Contains("ActionResult: Success", Program("MsiRun.exe", App, "UpdateConfig", "APPDIR=" & appDir,
            "LANGUAGE=de", "EDITION=Pro", "DBTYPE=MSSQL", "LICSERVER=lic01", "DBSERVER=db01",
            "DBDATABASE=pmm", "DBAUTHTYPE=SQL", "DBUSER=sa", "DBPASSWORD=1AF1FB44BE4B2DDD"))
        Assert.Equal("de Pro MSSQL lic01 db01 pmm SQL sa 1AF1FB44BE4B2DDD", File.ReadAllText(config))
    End Sub

    <Fact>
    Public Sub UpdateConfigFailsWhenTheConfigFileIsMissing()
        ' The new directory holds no Talratra.PMM.exe.config, so the action must report Failure.
        Assert.Contains("ActionResult: Failure", Program("MsiRun.exe", App, "UpdateConfig", "APPDIR=" & Temp()))
    End Sub
End Class
