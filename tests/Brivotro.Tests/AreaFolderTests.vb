Imports System.Text

Public Class AreaFolderTests
    <Fact>
    Public Sub RightClickOnARegistrationButtonOpensAnExistingAreaFolder()
        Dim log = Path.Combine(Path.GetTempPath(), "explorer-standin.log")
        ' Deleted first so that WaitFor below sees only what this test's clicks write.
        File.Delete(log)
        RunUi(Async Function()
                  Dim area = NewFolder()
                  Dim missingArea = Path.Combine(area, "missing")
                  Dim mainWindow = Await ShowMainWindow("A," & area, "B," & missingArea)
                  ' B's folder does not exist, so this right click must leave the log untouched,
                  ' and only A's folder may appear in it.
                  ClickTileButton(mainWindow, "B", "新規登録", MouseButtons.Right)
                  ClickTileButton(mainWindow, "A", "追加登録", MouseButtons.Right)
                  Await WaitFor(Function() File.Exists(log))
                  ' Waits a little past the first write so that any later line, such as one from
                  ' B, would still fail the assert.
                  Await Pump(300)
                  Assert.Equal({area}, File.ReadAllLines(log))
              End Function)
    End Sub

    <Fact>
    Public Sub RegistrationToAShareStoresItsCredentialOnce()
        Dim store = Path.Combine(Environment.GetEnvironmentVariable("HOME"), ".credential-store-standin")
        ' Removed so that the assert below sees only the lines this test writes.
        File.Delete(store)
        ' A fresh host name for each run keeps the share folder under /host new, and Finally
        ' deletes it.
        Dim host = "boardhost" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim credentialSettings As New Brivotro.CredentialSettingsData() With {.AutoRegister = True, .UserName = "boarduser", .Password = "secret"}
        credentialSettings.Save()
        Try
            RunUi(Async Function()
                      Dim mainWindow = Await ShowMainWindow("Share,\\" & host & "\boards\room1")
                      DropFile(mainWindow, WritePng(NewFolder(), "notice.png", 20, 10))
                      ClickTileButton(mainWindow, "Share", "追加登録")
                      Await WaitFor(Function() Messages.Contains("追加登録が完了しました。"))
                      ' Hex of the UTF-16LE bytes, two lowercase digits each: "A" gives "4100".
                      Dim hex = Function(text As String) String.Concat(Encoding.Unicode.GetBytes(text).Select(Function(b) b.ToString("x2")))
                      Dim stored = File.ReadAllLines(store)
                      Assert.Equal({$"2 {hex(host)} {hex(host & "\boarduser")} {hex("secret")}"}, stored)
                      Assert.Single(Directory.GetFiles("/" & host & "/boards/room1"))
                      ' A second registration to the same share also reports success but must
                      ' leave the store unchanged, so the credential is written only once.
                      ClickTileButton(mainWindow, "Share", "追加登録")
                      Await WaitFor(Function() Messages.Count = 2)
                      Assert.Equal({"追加登録が完了しました。", "追加登録が完了しました。"}, Messages)
                      Assert.Equal(stored, File.ReadAllLines(store))
                  End Function)
        Finally
            File.Delete(Brivotro.CredentialSettingsData.ConfigPath)
            File.Delete(store)
            Directory.Delete("/" & host, True)
        End Try
    End Sub
End Class
