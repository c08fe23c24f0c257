' Takes a catalogue name from the first command-line argument and finds the installation folder by
' climbing up from the executable's folder until bin64\visi.exe appears. It then collects the
' catalogue's .cfg files that exist under the Progress and Mould library trees. For each profile
' folder under User_profiles, each listed GUI language and each catalogue file found, it rewrites
' p_mould.cfg or p_progress.cfg so that the [CATALOGS] section gains a commented-out entry for the
' catalogue. Each failed check shows a critical message box and exits before any file is written.
Option Explicit On
Module Module1

    Public Sub main()

        Const APP_NAME As String = "Aggiunta catalogo normalizzati"
        Dim VisiFolder As String
        Dim ProfilesFolders As List(Of String)
        Dim UserProfileFolder As String
        Dim GuiLanguages() As String = {"Ita",
                                        "Chn",
                                        "Eng",
                                        "Esp",
                                        "Fra",
                                        "Ger",
                                        "Jpn",
                                        "Tchn",
                                        "Usa"}
        Dim StandardsCatalogues As List(Of String)
        Dim CatalogueName As String

        Try
            ' Index 0 holds the executable itself, so index 1 is the first real argument. With no
            ' argument the index is out of range, and the Catch reports it the same way as a blank
            ' name.
            CatalogueName = Environment.GetCommandLineArgs(1)
            If CatalogueName.Trim = "" Then Throw New Exception
        Catch ex As Exception
            MsgBox("Nessun catalogo da aggiungere specificato.", MsgBoxStyle.Critical, APP_NAME)
            Exit Sub
        End Try

        If Not GetVisiFolder(VisiFolder) Then
            MsgBox("Impossibile individuare la cartella di installazione di VISI. Assicurarsi che l'eseguibile si trovi dentro la cartella di installazione di VISI.", MsgBoxStyle.Critical, APP_NAME)
            Exit Sub
        End If

        StandardsCatalogues = GetCatalogueCfgFiles(VisiFolder, CatalogueName)
        If StandardsCatalogues.Count = 0 Then
            MsgBox("Nessun catalogo %c installato in %v.".Replace("%c", CatalogueName).Replace("%v", VisiFolder), MsgBoxStyle.Critical, APP_NAME)
            Exit Sub
        End If

        UserProfileFolder = VisiFolder & "\User_profiles"
        ProfilesFolders = GetProfilesFolders(UserProfileFolder)
        If ProfilesFolders.Count = 0 Then
            MsgBox("Nessun profilo trovato nella catrtella %u.".Replace("%u", UserProfileFolder), MsgBoxStyle.Critical, APP_NAME)
            Exit Sub
        End If

        For Each ProfileFolder As String In ProfilesFolders
            For Each GuiLanguage As String In GuiLanguages
                For Each StandardsCatalogue As String In StandardsCatalogues
                    ' The folder is chosen by a case-sensitive search for "Mould" in the found
                    ' path. A catalogue installed in both trees therefore updates both cfg files
                    ' in every language folder. The returned Boolean is ignored, so missing files
                    ' and failed writes pass silently.
                    AddCatalogue(CatalogueName, ProfileFolder & "\" & GuiLanguage, StandardsCatalogue.IndexOf("Mould") > -1)
                Next
            Next
        Next

    End Sub

    ''' <summary>
    ''' Returns True only when the file existed and was rewritten. If the file is missing, the
    ''' result is never assigned and stays at its default of False.
    ''' </summary>
    Function AddCatalogue(ByVal CatalogueName As String, ByVal ProfileLanguageFolder As String, ByVal Mould As Boolean) As Boolean
        Dim CfgFilePath As String
        Dim Enc As System.Text.Encoding
        Dim Lines() As String
        Dim ToLines() As String
        Dim ToLinesCount As Integer
        Dim AfterSupplierCompatibility As Boolean
        Dim InCatalogsSection As Boolean

        Try

            Enc = System.Text.Encoding.Default

            CfgFilePath = ProfileLanguageFolder & "\" & IIf(Mould, "p_mould.cfg", "p_progress.cfg")

            If System.IO.File.Exists(CfgFilePath) Then

                Lines = System.IO.File.ReadAllLines(CfgFilePath, Enc)
                ' This gives Lines.Length + 1 slots. One is enough because the insertion happens
                ' only once: after [SUPPLIER_COMPATIBILITY], AfterSupplierCompatibility stays set
                ' and [CATALOGS] is no longer tested. For example, 10 lines give 11 slots.
                ReDim ToLines(Lines.Length)
                ' Holds the index of the last filled slot, so -1 means empty. The final ReDim
                ' Preserve trims the array to ToLinesCount + 1 elements.
                ToLinesCount = -1
                For i As Integer = 0 To Lines.Length - 1

                    ' From the line after [CATALOGS] up to [SUPPLIER_COMPATIBILITY], any entry
                    ' whose name (before "=", without "#") is the catalogue name in any case is
                    ' dropped. This removes old entries, while the inserted line is kept because
                    ' it never comes from Lines.
                    If InCatalogsSection Then
                        ' For example, "#  MyCat = 1;" loses its leading "#" and spaces, is split
                        ' at "=" and trimmed to "MyCat", and is then compared in upper case.
                        If Lines(i).TrimStart("#"c, " "c).Split("="c)(0).Trim.ToUpper <> CatalogueName.ToUpper Then
                            ToLinesCount = ToLinesCount + 1
                            ToLines(ToLinesCount) = Lines(i)
                        End If
                        ' Matches only the whole line exactly, so surrounding spaces prevent a
                        ' match. Without a match, dropping continues to the end of the file.
                        If Lines(i).ToUpper = "[SUPPLIER_COMPATIBILITY]" Then
                            InCatalogsSection = False
                            AfterSupplierCompatibility = True
                        End If
                    ElseIf AfterSupplierCompatibility Then
                        ToLinesCount = ToLinesCount + 1
                        ToLines(ToLinesCount) = Lines(i)
                    Else
                        ToLinesCount = ToLinesCount + 1
                        ToLines(ToLinesCount) = Lines(i)
                        ' If no line equals [CATALOGS] exactly, the file is written back
                        ' unchanged.
                        If Lines(i).ToUpper = "[CATALOGS]" Then
                            ToLinesCount = ToLinesCount + 1
                            ToLines(ToLinesCount) = "# " & CatalogueName & " = 1;"
                            InCatalogsSection = True
                        End If
                    End If

                Next

                ReDim Preserve ToLines(ToLinesCount)
                ' Uses the same encoding as the read, so characters decoded with the system
                ' default are written back with it.
                System.IO.File.WriteAllLines(CfgFilePath, ToLines, Enc)
                AddCatalogue = True

            Else

                ' File non trovato

            End If

        Catch ex As Exception

            AddCatalogue = False

        End Try

    End Function

    Function GetCatalogueCfgFiles(ByVal VisiFolder As String, ByVal CatalogueName As String) As List(Of String)
        Dim FilePath As String
        GetCatalogueCfgFiles = New List(Of String)
        ' Builds the expected path Dbs\Progress\<name>\<name>.cfg, and then the same under Mould,
        ' so the list holds zero, one or two paths.
        FilePath = VisiFolder & "\Library\Common\PARAM-NG\Dbs\Progress\" & CatalogueName & "\" & CatalogueName & ".cfg"
        If System.IO.File.Exists(FilePath) Then GetCatalogueCfgFiles.Add(FilePath)
        FilePath = VisiFolder & "\Library\Common\PARAM-NG\Dbs\Mould\" & CatalogueName & "\" & CatalogueName & ".cfg"
        If System.IO.File.Exists(FilePath) Then GetCatalogueCfgFiles.Add(FilePath)
    End Function

    Function GetProfilesFolders(UserProfileFolder As String) As List(Of String)
        GetProfilesFolders = New List(Of String)
        If Not System.IO.Directory.Exists(UserProfileFolder) Then Exit Function
        ' Takes only immediate subfolders, and each one is treated as a profile.
        For Each profiledir As String In System.IO.Directory.GetDirectories(UserProfileFolder)
            GetProfilesFolders.Add(profiledir)
        Next
    End Function

    Private Function GetVisiFolder(ByRef VisiFolder As String) As Boolean
        Try
            VisiFolder = My.Application.Info.DirectoryPath
            While Not System.IO.File.Exists(VisiFolder & "\bin64\visi.exe")
                ' At the drive root GetParent returns Nothing, so ToString throws and the Catch
                ' returns False.
                VisiFolder = System.IO.Directory.GetParent(VisiFolder).ToString
            End While
            GetVisiFolder = True
        Catch ex As Exception
            GetVisiFolder = False
        End Try
    End Function

End Module
