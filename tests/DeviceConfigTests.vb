''' <summary>
''' DeviceConfig over IPC.
''' </summary>
Public Class DeviceConfigTests

    <Fact>
    Public Sub GetProfilesListsTheProfileNames()
        Using srv As New Server
            Assert.Equal("<Profiles><Profile><Name>Outlook</Name></Profile><Profile><Name>Work</Name></Profile></Profiles>", srv.Config.GetProfiles)
        End Using
    End Sub

    <Fact>
    Public Sub GetStoresListsTheStoresOfThatProfile()
        Using srv As New Server
            Dim oConfig As DeviceConfig = srv.Config
            oConfig.GetProfiles()
            ' Profiles are listed before stores, mirroring the order of calls; the mailbox store
            ' comes before the archive.
            Assert.Equal("<Stores><Store><Name>Mailbox - Sam Carter</Name></Store><Store><Name>Archive</Name></Store></Stores>", oConfig.GetStores("Outlook"))
        End Using
    End Sub

    <Fact>
    Public Sub GetFoldersListsTheContactFoldersOfTheStore()
        Using srv As New Server
            Dim oConfig As DeviceConfig = srv.Config
            oConfig.GetProfiles()
            oConfig.GetStores("Outlook")
            ' Only contact folders are listed; a subfolder's name is its path within the store,
            ' Count is its number of items and Contact is 1.
            Assert.Equal("<Folders><Folder><Name>Contacts</Name><Count>3</Count><Contact>1</Contact></Folder>" &
                         "<Folder><Name>Contacts\Work</Name><Count>1</Count><Contact>1</Contact></Folder>" &
                         "<Folder><Name>Global Contacts</Name><Count>0</Count><Contact>1</Contact></Folder></Folders>",
                         oConfig.GetFolders("Outlook", "Mailbox - Sam Carter"))
        End Using
    End Sub

    <Fact>
    Public Sub GetFoldersGoesFiveLevelsDeepInAMailboxOfTheClientsOwn()
        Dim sFolders As String = ""
        ' Counting down wraps each level around the one built before it, so L1 holds L2 and so on
        ' down to L6, each with one item.
        For i As Integer = 6 To 1 Step -1
            sFolders = Folder("L" & i, "IPM.Contact", "<Item/>" & sFolders, False)
        Next
        Using srv As New Server(, Mailbox(Folder("Mail", "IPM.Note", "") & sFolders))
            Dim oConfig As DeviceConfig = srv.Config
            oConfig.GetStores("Test")
            Dim aNames As String() = UCDatabase.StringToPacket(oConfig.GetFolders("Test", "Store")).SubPackets.Select(Function(o) o.Value("Name")).ToArray
            ' The listing stops at L4 and the mail folder is left out; below the first level a
            ' name holds only the parent and the folder itself.
            Assert.Equal({"L1", "L1\L2", "L2\L3", "L3\L4"}, aNames)
        End Using
    End Sub

End Class
