' Builds a VBA UserForm inside a given VB project from the range currently selected in a running
' spreadsheet application, with one Label for each non-empty cell, placed according to that cell's
' position and size. The constructor attaches to the running application and opens Database.xls,
' so it must run before either 生成新窗体 overload. The public overload reads layout settings from that
' workbook's "List" sheet and passes them to the private overload, which creates and positions the
' labels. Cells holding numbers become named labels whose TabIndex equals that number, and text
' cells become centred caption labels. Quit releases the COM objects, and it also runs when
' Database.xls is closed in the application.
Imports Microsoft.Office.Interop
Imports Microsoft.Vbe.Interop
Imports System.Windows.Forms
Imports System.Threading


Public Class UserFormDesigner

    ''' <summary>
    ''' Declared WithEvents so that WorkbookBeforeClose is handled; setting it to Nothing detaches
    ''' that handler.
    ''' </summary>
    Public WithEvents ExcelApp As Excel.Application
    Dim databaseWorkbook As Object
    Dim dbpath As String
    ''' <summary>
    ''' 根据窗口Handle获取其线程ID
    ''' ref lpdwProcessId 返回进程ID
    ''' </summary>
    Declare Function GetWindowThreadProcessId Lib "user32" (ByVal hWnd As Integer, ByRef lpdwProcessId As Integer) As Integer
    ''' <summary>
    ''' dbpath is joined directly to "Database.xls", so it must end with a path separator. Any
    ''' failure here is shown in a message box, and databaseWorkbook stays Nothing.
    ''' </summary>
    Public Sub New(dbpath As String)
        Try
            ' GetObject with no path only attaches to an instance that is already running. It
            ' tries the Et.Application ProgID first and then Excel.Application; if both fail, the
            ' outer Catch reports the error.
            Try
                ExcelApp = GetObject(, "Et.Application")
            Catch

                ExcelApp = GetObject(, "Excel.Application")
            End Try
            Me.dbpath = dbpath & "Database.xls"

            Threading.Thread.Sleep(500)
            databaseWorkbook = ExcelApp.Workbooks.Open(Me.dbpath)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Errors from closing the workbook are ignored so that the COM releases in Finally still run.
    ''' </summary>
    Public Sub Quit()
        Try
            databaseWorkbook.Close()
            databaseWorkbook.Quit(True)

        Catch
            '可以关闭destroy后的xlsapp,虽然xlsapp看似没销毁，点是其对象已经无效了
        Finally
            If Not (databaseWorkbook Is Nothing) Then
                Runtime.InteropServices.Marshal.ReleaseComObject(databaseWorkbook)
            End If
            If Not (ExcelApp Is Nothing) Then
                ' The events are unhooked while the object is still valid, then it is released.
                Dim app As Excel.Application = ExcelApp
                ExcelApp = Nothing
                Runtime.InteropServices.Marshal.ReleaseComObject(app)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Layout settings come from List!B1 (layout name), B2 (extra height per row), B4 (right
    ''' padding for text labels) and B5 (upward shift for numeric labels). The source range is
    ''' whatever the user has selected at the time of the call, and any error is shown with its
    ''' stack trace.
    ''' </summary>
    Public Sub 生成新窗体(oVBP As VBProject)
        Try
            Dim sheetList = databaseWorkbook.Sheets("List")
            Dim selection = ExcelApp.Selection
            ''--------- 此处选择烧陈表的名字
            Dim codLineHeight As Double = sheetList.Range("B2").value

            Dim LayoutSheetName As String = sheetList.Range("B1").value
            Dim codLineHeightForNameLabel As Double = sheetList.Range("B5").value

            Dim codElementRightPadding As Double = sheetList.Range("B4").value

            生成新窗体(selection, oVBP, codLineHeight, LayoutSheetName, codLineHeightForNameLabel, codElementRightPadding)

            If sheetList IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(sheetList)
            End If
            If selection Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(selection)
            End If
            If oVBP Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(oVBP)
            End If

        Catch e As Exception
            MsgBox("生成新窗体错误" + e.Message + e.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' The form is made 1.5 times as wide as the selection. Its height is the selection height plus
    ''' codLineHeight for each row plus 50; for example, a 200pt selection with 10 rows and a line
    ''' height of 6 gives 310.
    ''' </summary>
    Private Sub 生成新窗体(selection As Excel.Range, oVBP As VBProject, codLineHeight As Double, LayoutSheetName As String, codLineHeightForNameLabel As Double, codElementRightPadding As Double)
        Dim newFrm As Object = oVBP.VBComponents.Add(vbext_ComponentType.vbext_ct_MSForm)  ''VBP的里面的Form add

        '-----保证不会显示横向滚动条
        newFrm.Properties("Width").Value = selection.Width * 1.5
        newFrm.Properties("Height").Value = selection.Height + selection.Rows.Count * codLineHeight + 50

        '采取数字index索引生成的新From的Item
        Dim rowindex, columnindex As Integer
        Dim targetCell As Excel.Range
        Dim tagString As Object
        Dim newLabel As Object

        Dim orderCtlDic As New Dictionary(Of Integer, Object)  '使用dictionary来按名排序

        '------------- 生成新窗体Items的逐个Add------
        For rowindex = 1 To selection.Rows.Count
            For columnindex = 1 To selection.Columns.Count
                targetCell = selection.Cells(rowindex, columnindex)
                If targetCell.value Is Nothing Then
                    tagString = String.Empty
                Else
                    tagString = targetCell.value.ToString()
                End If


                '如果是数字控件，目前的约定是tagString = id，ID的
                If IsNumeric(tagString) And tagString <> String.Empty Then

                    newLabel = newFrm.Designer.Controls.Add("Forms.Label.1")

                    With newLabel
                        .Left = targetCell.Left - selection(1).Left + 20 '与上沿的预留部分 除去
                        ' Each earlier row adds codLineHeight, which spreads the rows apart, and
                        ' numeric labels are also lifted. For example, a cell in row 3 that sits
                        ' 30pt below the first cell, with a line height of 6 and a lift of 4,
                        ' gives 30+12+20-4=58.
                        .Top = targetCell.Top - selection(1).Top + codLineHeight * (rowindex - 1) + 20 - codLineHeightForNameLabel
                        ' Each extra merged row adds one codLineHeight, so the label keeps pace
                        ' with the row spreading applied to Top.
                        .Height = targetCell.MergeArea.Height + (targetCell.MergeArea.Rows.Count - 1) * codLineHeight  '如果合并N区域，则控件的高度就是合并部分
                        .Width = targetCell.MergeArea.Width  '如果合并N区域，则控件的宽度就是合并部分
                        .TextAlign = 1 '靠左对齐

                        .FontName = IIf(targetCell.Font.Name.ToString = String.Empty, "仿宋_GB2312", targetCell.Font.Name)
                        ' The font size is Null when the cell mixes sizes, so 12 is used.
                        .FontSize = IIf(targetCell.Font.size Is Nothing OrElse IsDBNull(targetCell.Font.size), 12, targetCell.Font.size)
                        .TabIndex = 0
                        ' The key is Val of the cell text converted to Integer, so two cells with
                        ' the same number make Add throw, and the public overload's Catch reports
                        ' it.
                        orderCtlDic.Add(Val(tagString), newLabel)
                        '用文本填写的id 是tagString
                        ' 文本框控件名
                        .Name = "Lbl_" & targetCell.value
                        '默认没有边框
                        If LayoutSheetName = "Border" Then
                            .BorderStyle = 1
                        End If
                    End With

                ElseIf tagString <> String.Empty Then
                    newLabel = newFrm.Designer.Controls.Add("Forms.Label.1")

                    With newLabel
                        .Left = targetCell.Left - selection(1).Left + 20 '与上沿的预留部分 除去
                        ' Text labels are not lifted, and their width is reduced by
                        ' codElementRightPadding.
                        .Top = targetCell.Top - selection(1).Top + codLineHeight * (rowindex - 1) + 20
                        .Height = targetCell.MergeArea.Height   '如果合并N区域，则控件的高度就是合并部分
                        .Width = targetCell.MergeArea.Width - codElementRightPadding  '如果合并N区域，则控件的宽度就是合并部分
                        .Caption = selection.Cells(rowindex, columnindex).value
                        .TextAlign = 3 ' fmTextAlignCenter = 3
                        .FontName = IIf(targetCell.Font.Name.ToString = String.Empty, "仿宋_GB2312", targetCell.Font.Name)
                        .FontSize = IIf(targetCell.Font.size Is Nothing OrElse IsDBNull(targetCell.Font.size), 12, targetCell.Font.size)
                        .TabIndex = 0
                    End With
                End If


                If Not (targetCell Is Nothing) Then
                    Runtime.InteropServices.Marshal.ReleaseComObject(targetCell)
                End If
            Next
        Next

        '---- 将dictionary变为数组，进行重新排序，
        '----然后将dictionary与value挂起
        Dim sortArray = orderCtlDic.Keys.ToArray()
        Array.Sort(sortArray)
        Dim i As Integer
        For i = 0 To orderCtlDic.Count - 1
            orderCtlDic.Item(sortArray(i)).TabIndex = sortArray(i)
        Next

        ' Failures while showing the code pane or setting the title bar are ignored, and Finally
        ' releases the selection, the new form and the project.
        Try
            newFrm.CodeModule.CodePane.Show()   '打开Form代码
            newFrm.Designer.HasTitleBar = True
        Catch
        Finally
            If Not (selection Is Nothing) Then
                Runtime.InteropServices.Marshal.ReleaseComObject(selection)
            End If
            If Not (newFrm Is Nothing) Then
                Runtime.InteropServices.Marshal.ReleaseComObject(newFrm)
            End If
            If Not (oVBP Is Nothing) Then
                Runtime.InteropServices.Marshal.ReleaseComObject(oVBP)
            End If
        End Try

    End Sub



    ''' <summary>
    ''' Only closing Database.xls triggers Quit, so the COM references are released before that
    ''' workbook goes away; closing any other workbook has no effect here.
    ''' </summary>
    Private Sub ExcelApp_WorkbookBeforeClose(Wb As Excel.Workbook, ByRef Cancel As Boolean) Handles ExcelApp.WorkbookBeforeClose
        If Wb.Name = "Database.xls" Then
            Try
                Quit()
            Catch
            Finally
                ExcelApp = Nothing
            End Try
        End If
    End Sub
End Class
