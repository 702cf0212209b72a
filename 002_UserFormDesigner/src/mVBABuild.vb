''' <summary>
''' Exports a workbook's VBA modules to a timestamped folder beside it and imports modules back from
''' a folder the user picks, working through the VBE object model. Export walks the project's
''' components, skips those with almost no code, and writes each one by its component type. Import
''' first queues file paths in module-level dictionaries through 处理代码; the parameterless
''' importComponents then imports the queued files, removes queued modules, reports the count and
''' clears the add queue. The shared fields carry the workbook, project and queues between these
''' calls, so queueing must happen before that import runs, whether directly or after 延迟导入's delay.
''' </summary>
Public Module mVBABuild
    Private WithEvents App As Microsoft.Office.Interop.Excel.Application
    Dim CurWorkbook
    ''' <summary>
    ''' Queue of module name to file path to import; Nothing whenever no import is pending, which
    ''' makes the parameterless importComponents do nothing.
    ''' </summary>
    Dim TAddNewComponents
    ''' <summary>
    ''' Queue of module name to the file entry that asked for that module's removal.
    ''' </summary>
    Dim TModuleRemove
    Dim to_VBAProject As Microsoft.Vbe.Interop.VBProject
    ''' <summary>
    ''' Full path of the workbook, used to find its project again when no project was handed in.
    ''' </summary>
    Dim TVBproject As String
    Public VbeInstance

    ''' <summary>
    ''' Matches on the project's full file path; a project whose FileName can't be read is skipped
    ''' rather than stopping the search. Returns Nothing when no project matches.
    ''' </summary>
    Public Function GetVBEprojByName(filename)
        For Each p In VbeInstance.VBProjects
            Try
                If p.filename = filename Then Return p
            Catch
            End Try
        Next
        Return Nothing
    End Function

    Public Function 从文件夹导入(ByVal tActiveWorkbook, ByVal vbeobject) As Integer
        Dim tfoldername
        CurWorkbook = tActiveWorkbook
        App = CurWorkbook.Application

        ' The picker starts from the folder named after the workbook without its extension, the
        ' same place an export writes into.
        tfoldername = PickFolder(CurWorkbook.Path & "\" & System.IO.Path.GetFileNameWithoutExtension(CurWorkbook.Name))
        If tfoldername = String.Empty Then
            MsgBox("导入代码时出现问题,请使用导出代码同文件夹名")
            Return 0
        End If
        VbeInstance = vbeobject
        TVBproject = CurWorkbook.FullName
        ' Returns the count of queued files, or 0 when the user cancels the picker.
        Return importComponents(GetVBEprojByName(TVBproject), tfoldername, True)
    End Function

    Public Function PickFolder(Optional 预设 = "") As Object
        Dim fd
        Dim sItem As String
        If 预设 <> String.Empty Then
            ' Changes the process's current drive and directory only when the preset folder
            ' exists.
            If System.IO.Directory.Exists(预设) Then ChDrive(预设) : ChDir(预设)
        End If

        fd = App.FileDialog(Microsoft.Office.Core.MsoFileDialogType.msoFileDialogFolderPicker)

        With fd
            ' Show returns -1 when the user confirms a folder; any other result counts as a cancel
            ' and gives an empty string.
            If .Show() = -1 Then
                sItem = .SelectedItems(1)
            Else
                sItem = String.Empty
            End If
        End With
        PickFolder = sItem
        fd = Nothing
    End Function

    Public Function 导出所有模块(ByVal tActiveWorkbook, ByVal tvbaProject) As String
        CurWorkbook = tActiveWorkbook
        App = CurWorkbook.Application

        导出所有模块 = exportComponents(tvbaProject)
        ' Releases the workbook's COM reference once export is done; the field still holds the
        ' released object.
        If CurWorkbook IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(CurWorkbook)
    End Function

    ''' <summary>
    ''' Builds the export folder path as fName, a backslash, the base name, then "ExportedCode" plus
    ''' a yyyyMMdd_HHmmss stamp. With ReturnWithDate the folders are created; without it an empty
    ''' string comes back unless that stamped folder already exists. If fName has no backslash, Ret
    ''' is never set and Nothing is returned.
    ''' </summary>
    Private Function exportComponents(ByVal fName As String, ByVal ReturnWithDate As Boolean) As String
        Dim parentFolder As String = Nothing
        Dim fso As Object
        Dim datedFolder As String
        Dim Ret As String
        If InStr(fName, "\") > 0 Then
            fso = CreateObject("Scripting.FileSystemObject")
            parentFolder = fso.GetAbsolutePathName(fName) & "\"

            datedFolder = parentFolder & "\" & System.IO.Path.GetFileNameWithoutExtension(fName) & "\" & "ExportedCode"
            datedFolder = datedFolder & Now.ToString("yyyyMMdd_HHmmss") & "\"
            If ReturnWithDate Then
                If Not (fso.FolderExists(parentFolder)) Then
                    System.IO.Directory.CreateDirectory(parentFolder)
                End If
                If Not (fso.FolderExists(datedFolder)) Then
                    System.IO.Directory.CreateDirectory(datedFolder)
                End If
            Else
                If Not (fso.FolderExists(datedFolder)) Then
                    datedFolder = String.Empty
                End If
            End If
            Ret = datedFolder
        End If


        Return Ret
    End Function


    ''' <summary>
    ''' Exports each module with code into the dated folder beside the workbook, by its type:
    ''' .bas, .cls, .frm, and the code text of document modules. Returns the folder.
    ''' </summary>
    Private Function exportComponents(ByVal tvbaProject As Microsoft.Vbe.Interop.VBProject) As String
        ' The folder name comes from the workbook path plus its name without extension, with a
        ' fresh timestamp on each call.
        Dim pName As String = exportComponents(CurWorkbook.Path & "\" & System.IO.Path.GetFileNameWithoutExtension(CurWorkbook.Name), True)
        For Each tVBACom As Microsoft.Vbe.Interop.VBComponent In tvbaProject.VBComponents
            If 是否有代码(tVBACom) Then
                Select Case tVBACom.Type
                    Case Microsoft.Vbe.Interop.vbext_ComponentType.vbext_ct_StdModule : exportcomponent(pName, tVBACom, ".bas")
                    Case Microsoft.Vbe.Interop.vbext_ComponentType.vbext_ct_ClassModule : exportcomponent(pName, tVBACom, ".cls")
                    Case Microsoft.Vbe.Interop.vbext_ComponentType.vbext_ct_MSForm : exportcomponent(pName, tVBACom, ".frm")
                    ' Any type not named above, such as document modules, goes through
                    ' exportCodeText.
                    Case Else : exportCodeText(pName, tVBACom)
                End Select
            End If
        Next
        Return pName
    End Function

    ''' <summary>
    ''' A module with more than two lines always counts as having code; otherwise only its first
    ''' line is checked. For example, a one-line module holding just "Option Explicit" gives False,
    ''' while a two-line one starting with "Sub X" gives True.
    ''' </summary>
    Private Function 是否有代码(component As Microsoft.Vbe.Interop.VBComponent) As Boolean
        Dim res As Boolean
        res = True
        If component.CodeModule.CountOfLines > 2 Then Return res
        Dim firstLine As String = Trim(component.CodeModule.Lines(1, 1))
        Select Case firstLine
            Case String.Empty, "Option Explicit"
                res = False
        End Select

        Return res
    End Function

    Private Sub exportcomponent(ByVal pName As String, ByVal tVBACom As Microsoft.Vbe.Interop.VBComponent, ByVal extension As String)

        tVBACom.Export(pName & "\" & tVBACom.Name & extension)

    End Sub


    Private Sub exportCodeText(ByVal pName As String, ByVal tVBACom As Microsoft.Vbe.Interop.VBComponent)
        ' Writes only the code lines as UTF-8 text, not a VBE export, under a .cls extension.
        System.IO.File.WriteAllText(pName & "\" & tVBACom.Name & ".cls", tVBACom.CodeModule.Lines(1, tVBACom.CodeModule.CountOfLines), System.Text.Encoding.UTF8)
    End Sub

    Public Sub 延迟导入(ByVal tActiveWorkbook, ByVal tvbaProject) 'wait untill windows created on open to reimport
        CurWorkbook = tActiveWorkbook
        to_VBAProject = tvbaProject
        延迟.init(2000, AddressOf importComponents)
    End Sub

    Private Sub 处理代码(component As Object, ByVal TAppend As Boolean)
        Dim fileName As String = component.FileName
        ' The queue key is the part of the file name before the first ".".
        Dim moduleName As String = Left(fileName, InStr(fileName, ".") - 1)

        ' Names of four characters or fewer are ignored.
        If Len(fileName) > 4 Then

            Dim extension As String = Right(fileName, 4)
            Select Case extension
                Case Is = ".bas"
                    ' .bas files are queued only when TAppend is set, while .cls and .frm files
                    ' are always queued (a .Designer.cls file queues its module for removal).
                    If Not TAppend Then Exit Sub
                    TAddNewComponents.Add(moduleName, component.Path)
                Case Is = ".cls", ".frm"
                    ' "Form1.Designer.cls" is 18 characters and ends with ".Designer.cls", so
                    ' "Form1" goes to the removal queue instead of being imported.
                    If (Len(fileName) > 13) And (Right(fileName, 13) = ".Designer.cls") Then
                        TModuleRemove.Add(moduleName, component)
                        Exit Sub
                    End If
                    TAddNewComponents.Add(moduleName, component.Path)
                Case Else
                    Exit Sub
            End Select
        End If
    End Sub

    Private Sub RemoveExistingComponent(vbProj As Microsoft.Vbe.Interop.VBProject, compName As String)

        ' Removal is skipped when no component of that name exists, so missing names are not an
        ' error.
        If IsExistingComponent(vbProj, compName) Then
            Dim comp As Microsoft.Vbe.Interop.VBComponent = vbProj.VBComponents.Item(compName)
            vbProj.VBComponents.Remove(comp)
        End If
    End Sub

    Public Sub importComponents()
        Dim tcomkey As String

        If TAddNewComponents IsNot Nothing Then
            ' The project is found again by name when the import runs, unless one was handed in.
            If to_VBAProject Is Nothing Then to_VBAProject = GetVBEprojByName(TVBproject)

            For Each tcomkey In TAddNewComponents.Keys
                ' All queued files are imported before any queued removal runs.
                import_comp(to_VBAProject, TAddNewComponents(tcomkey))
            Next

            For Each tcomkey In TModuleRemove.Keys
                RemoveExistingComponent(to_VBAProject, tcomkey)
            Next

            If CurWorkbook IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(CurWorkbook)

            ' Reports added and removed entries together as one count.
            System.Windows.Forms.MessageBox.Show(String.Format("模块 {0}.", TAddNewComponents.Count() + TModuleRemove.Count))
            ' Clearing the add queue and project means a repeated call does nothing until the next
            ' queueing step.
            TAddNewComponents = Nothing
            to_VBAProject = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Queues the folder's files through 处理代码, then imports them. Returns how many were queued.
    ''' </summary>
    Private Function importComponents(ByVal project As Microsoft.Vbe.Interop.VBProject, ByVal folder As String, ByVal TAppend As Boolean) As Integer
        to_VBAProject = project
        TAddNewComponents = New Dictionary(Of String, String)
        TModuleRemove = New Dictionary(Of String, Object)
        For Each file In System.IO.Directory.GetFiles(folder)
            处理代码(New With {.FileName = System.IO.Path.GetFileName(file), .Path = file}, TAppend)
        Next
        ' The count is taken before the import runs, so it reflects what was queued, not what
        ' succeeded.
        importComponents = TAddNewComponents.Count + TModuleRemove.Count
        importComponents()
    End Function

    Private Sub import_comp(proj As Microsoft.Vbe.Interop.VBProject, filename As String)
        proj.VBComponents.Import(filename)
    End Sub

    ''' <summary>
    ''' Item throws for an unknown name, so reaching the catch means the component is absent.
    ''' </summary>
    Private Function IsExistingComponent(ByRef vbp As Microsoft.Vbe.Interop.VBProject, ByVal compName As String) As Boolean
        Try
            vbp.VBComponents.Item(compName)
            IsExistingComponent = True
        Catch
            IsExistingComponent = False
        End Try
    End Function

End Module
