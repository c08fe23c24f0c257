''' <summary>
''' Checks the catalogue installer against a stub VISI tree, found by walking up from the test
''' output folder, and against cfg files written into a fresh temp folder per test. One test runs
''' the program end to end under mono on a copy of the stub tree; the rest call AddCatalogue and
''' GetCatalogueCfgFiles directly.
''' </summary>
Public Class Module1Tests

    ''' <summary>
    ''' Climbs one parent at a time until a folder holds stubs/VISI.
    ''' </summary>
    Private Shared Function StubVisiFolder() As String
        Dim Folder As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(Folder, "stubs", "VISI"))
            Folder = Directory.GetParent(Folder).FullName
        End While
        StubVisiFolder = Path.Combine(Folder, "stubs", "VISI")
    End Function

    Private Shared Function NewFolder() As String
        ' A random name gives each test its own empty folder.
        NewFolder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(NewFolder)
    End Function

    <Fact>
    Public Sub ExeInsideInstallationAddsCatalogueToEveryProfile()
        Dim Visi As String = Path.Combine(NewFolder(), "VISI")
        FileIO.FileSystem.CopyDirectory(StubVisiFolder(), Visi)
        Dim Exe As String = Path.Combine(Visi, "bin64", "AddVisiCatalogues.exe")
        ' The test assembly is copied in as the executable, so Module1 runs from bin64 inside the
        ' copied installation.
        File.Copy(GetType(Module1).Assembly.Location, Exe)

        Dim Info As New ProcessStartInfo("mono", """" & Exe & """ Alpha")
        Info.UseShellExecute = False
        ' MONO_IOMAP=all lets mono resolve paths regardless of separator style and case.
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using Run As Process = Process.Start(Info)
            Assert.True(Run.WaitForExit(60000))
            Assert.Equal(0, Run.ExitCode)
        End Using

        Dim Profiles As String = Path.Combine(Visi, "User_profiles")
        ' All four Default files must end up identical.
        For Each Cfg As String In {"Default/Ita/p_progress.cfg", "Default/Ita/p_mould.cfg", "Default/Eng/p_progress.cfg", "Default/Eng/p_mould.cfg"}
            Assert.Equal({"[CATALOGS]", "# Alpha = 1;", "# Gamma = 1;", "[SUPPLIER_COMPATIBILITY]", "Gamma = 1;"}, File.ReadAllLines(Path.Combine(Profiles, Cfg)))
        Next
        Assert.Equal({"[CATALOGS]", "# Alpha = 1;", "# Gamma = 1;", "# BETA = 0;", "[SUPPLIER_COMPATIBILITY]", "Alpha = 1;", "Beta = 1;"}, File.ReadAllLines(Path.Combine(Profiles, "Shop/Ita/p_progress.cfg")))
        Assert.Equal({"[CATALOGS]", "# Alpha = 1;", "# Gamma = 1;", "[SUPPLIER_COMPATIBILITY]", "Alpha = 1;"}, File.ReadAllLines(Path.Combine(Profiles, "Shop/Ita/p_mould.cfg")))
    End Sub

    <Fact>
    Public Sub AddCatalogueDropsOnlyItsOwnOldEntriesUpToSupplierCompatibility()
        Dim Folder As String = NewFolder()
        Dim Cfg As String = Path.Combine(Folder, "p_mould.cfg")
        File.WriteAllLines(Cfg, {"[GENERAL]", "Beta = 2;", "[catalogs]", "# beta = 0;", "#BETA=1;", "# BetaPlus = 1;", "# Gamma = 1;", "[SUPPLIER_COMPATIBILITY]", "Beta = 1;", "[CATALOGS]"})

        ' True targets p_mould.cfg; Beta entries in [catalogs] match regardless of case and
        ' spacing, so both old Beta lines go, BetaPlus stays, and "# Beta = 1;" lands right after
        ' the header, while Beta lines outside that section stay.
        Assert.True(AddCatalogue("Beta", Folder, True))

        Assert.Equal({"[GENERAL]", "Beta = 2;", "[catalogs]", "# Beta = 1;", "# BetaPlus = 1;", "# Gamma = 1;", "[SUPPLIER_COMPATIBILITY]", "Beta = 1;", "[CATALOGS]"}, File.ReadAllLines(Cfg))
    End Sub

    <Fact>
    Public Sub AddCatalogueLeavesFilesWithoutCatalogsAndCreatesNone()
        Dim Folder As String = NewFolder()
        Dim Cfg As String = Path.Combine(Folder, "p_progress.cfg")
        File.WriteAllLines(Cfg, {"[GENERAL]", "Beta = 2;", "[SUPPLIER_COMPATIBILITY]"})

        ' A p_progress.cfg with no [CATALOGS] section is left unchanged, yet the call reports
        ' True.
        Assert.True(AddCatalogue("Beta", Folder, False))
        Assert.Equal({"[GENERAL]", "Beta = 2;", "[SUPPLIER_COMPATIBILITY]"}, File.ReadAllLines(Cfg))

        ' A missing p_mould.cfg reports False and is not created.
        Assert.False(AddCatalogue("Beta", Folder, True))
        Assert.False(File.Exists(Path.Combine(Folder, "p_mould.cfg")))
    End Sub

    <Fact>
    Public Sub GetCatalogueCfgFilesFindsProgressThenMould()
        Dim Visi As String = StubVisiFolder()

        ' Progress comes before Mould in the list.
        Dim Both As List(Of String) = GetCatalogueCfgFiles(Visi, "Alpha")
        Assert.Equal(2, Both.Count)
        Assert.Contains("\Progress\Alpha\", Both(0))
        Assert.Contains("\Mould\Alpha\", Both(1))

        Dim ProgressOnly As List(Of String) = GetCatalogueCfgFiles(Visi, "Beta")
        Assert.Equal(1, ProgressOnly.Count)
        Assert.Contains("\Progress\Beta\", ProgressOnly(0))

        Assert.Empty(GetCatalogueCfgFiles(Visi, "Delta"))
    End Sub

End Class
