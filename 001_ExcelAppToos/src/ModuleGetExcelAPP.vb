' Finds running Excel instances by walking the desktop's windows, and wraps each instance's
' application object in an ExcelApplication keyed by the process that owns the window.
' GetExcelAppList clears the shared _appDic and refills it through the GetExcelWindows callback.
' GetExcelAppByPID and CurrentExcelApp build on that list and release the COM objects of the
' entries they do not return. ExcelApplication passes properties and commands on to the late-bound
' application object and releases it on Dispose.
Imports System.Runtime.InteropServices

Public Class ExcelApplication
    Implements IDisposable

    ''' <summary>
    ''' Holds the late-bound Excel application object that every member below reaches Excel through;
    ''' Dispose and GetExcelAppByPID release it with Marshal.ReleaseComObject.
    ''' </summary>
    Public XlsApp = Nothing

    Public ReadOnly Property IsEnable As Boolean
        Get
            ' Any exception from reading sheets, for example when the instance no longer answers,
            ' makes the instance count as unavailable.
            Try
                XlsApp.sheets
                Return True
            Catch
                Return False
            End Try
        End Get
    End Property


    Public Property Caption As Object
        Get
            Return XlsApp.Caption
        End Get
        Set(value As Object)
            XlsApp.Caption = value
        End Set
    End Property

    Public ReadOnly Property Hwnd As Object
        Get
            Return XlsApp.Hwnd
        End Get
    End Property

    Public ReadOnly Property Path As Object
        Get
            Return XlsApp.Path
        End Get
    End Property

    Public Sub New(obj As Object, _pid As Long)
        XlsApp = obj
        PID = _pid
    End Sub


    Public ReadOnly Property 非编辑模式 As Boolean
        Get
            ' Writing Interactive back to its own value leaves the setting unchanged; True means
            ' Excel accepted a property write, and False means the write threw.
            Try
                XlsApp.Interactive = XlsApp.Interactive
                Return True
            Catch
                Return False
            End Try
        End Get
    End Property

    Public Sub 退出编辑模式()
        If 非编辑模式 Then

        End If
    End Sub
    ''' <summary>
    ''' Starts at 0, which equals neither 1 (A1) nor -4150 (R1C1).
    ''' </summary>
    Dim lastReferenceStyle = 0
    Public Sub 切换A1样式()
        Try
            If XlsApp.R1C1MODE Then
                ' Switches to A1 only when the style last recorded in lastReferenceStyle was R1C1, so this never
                ' switches on its first call.
                If lastReferenceStyle = -4150 Then
                    XlsApp.ReferenceStyle = 1
                End If

            End If
        Catch

        End Try
        ' lastReferenceStyle remembers the style seen after each switch for the next call.
        lastReferenceStyle = XlsApp.ReferenceStyle
    End Sub

    ''' <summary>
    ''' Toggles the reference style: 1 (A1) becomes -4150 (R1C1), and any other value becomes 1; the
    ''' result is stored for 切换A1样式.
    ''' </summary>
    Public Sub 切换RC样式()
        Try
            If XlsApp.ReferenceStyle = 1 Then
                XlsApp.ReferenceStyle = -4150
            Else
                XlsApp.ReferenceStyle = 1
            End If
        Catch
        End Try
        lastReferenceStyle = XlsApp.ReferenceStyle
    End Sub

    Public Property PID As Long
        Get
            Return _pid
        End Get
        Set(value As Long)
            _pid = value
        End Set
    End Property

    Private _pid As Long
    ''' <summary>
    ''' Returns one List(Of String) per sheet of the workbook chosen by path, holding the sheet name
    ''' and its Visible value as text; a COM error ends the loop quietly and returns the sheets read
    ''' so far.
    ''' </summary>
    Function 获取sheets列表(ByVal path) As ArrayList
        Dim al As New ArrayList
        Dim wks As Object = Nothing
        Try
            For Each wks In XlsApp.workbooks(path).sheets
                Dim tmpList As New List(Of String)
                tmpList.Add(wks.name)
                tmpList.Add(wks.visible)
                al.Add(tmpList)
                If wks IsNot Nothing Then
                    ' Releases each sheet right after reading it; setting wks to Nothing keeps
                    ' Finally from releasing the same sheet twice.
                    Marshal.ReleaseComObject(wks)
                    wks = Nothing
                End If
            Next
        Catch
        Finally
            ' wks is still set here only when an exception interrupted the loop after wks was
            ' assigned.
            If wks IsNot Nothing Then
                Marshal.ReleaseComObject(wks)
            End If
        End Try
        Return al
    End Function

    Sub SaveAs(ByVal wbkname As String, ByVal newpath As String)
        ' There is no error handling, so a missing workbook or a failed save throws to the caller.
        XlsApp.workbooks(wbkname).Saveas(newpath)
    End Sub



#Region "IDisposable Support"
    Private disposedValue As Boolean ' 检测冗余的调用

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' disposedValue makes repeat calls skip the release, so XlsApp is released at most once
        ' per instance.
        If Not Me.disposedValue Then
            If XlsApp IsNot Nothing Then
                Marshal.ReleaseComObject(XlsApp)
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Visual Basic 添加此代码是为了正确实现可处置模式。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 请勿更改此代码。请将清理代码放入上面的 Dispose(disposing As Boolean)中。
        Dispose(True)
    End Sub
#End Region

End Class

Public Module ModuleGetExcelAPP
    Private Delegate Function WindowEnumProc(hwnd As IntPtr, lParam As Integer) As Boolean
    Private Declare Function GetDesktopWindow Lib "user32" () As IntPtr
    Private Declare Function EnumChildWindows Lib "user32.dll" (ByVal hWndParent As IntPtr, ByVal lpEnumFunc As WindowEnumProc, ByVal lParam As IntPtr) As Boolean
    Private Declare Function GetClassName Lib "user32.dll" Alias "GetClassNameA" (ByVal hWnd As IntPtr, ByVal lpClassName As String, ByVal nMaxCount As Integer) As Integer


    Private Declare Function AccessibleObjectFromWindow% Lib "oleacc" (ByVal hwnd As IntPtr, ByVal dw As Integer, ByRef riid As Guid, <MarshalAs(UnmanagedType.IUnknown)> ByRef ppvObject As Object)

    Private Declare Auto Function GetWindowThreadProcessId Lib "user32.dll" (ByVal hWnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer

    Dim _objList As New List(Of String)
    ''' <summary>
    ''' Shared by all module members; GetExcelAppList returns this same instance, so a later
    ''' enumeration also changes what an earlier caller holds.
    ''' </summary>
    Dim _appDic As New Dictionary(Of Long, ExcelApplication)
    Public Function GetExcelAppList() As Dictionary(Of Long, ExcelApplication)
        _appDic.Clear()
        ' EnumChildWindows calls GetExcelWindows for each descendant window of the desktop for as
        ' long as the callback returns True.
        EnumChildWindows(GetDesktopWindow, AddressOf GetExcelWindows, IntPtr.Zero)
        Return _appDic
    End Function

#Region "测试函数"
    Private Sub nonuseTest()
        EnumChildWindows(GetDesktopWindow, AddressOf GetExcelWindows, IntPtr.Zero)
        If _objList.Count > 0 Then
            MsgBox(String.Join(Environment.NewLine, _objList))
        End If
    End Sub
#End Region

    Public Function initVBA() As String
        Return ""
    End Function
    Public Function GetExcelAppByPID(ByVal pid As Long) As ExcelApplication
        Try
            GetExcelAppList()
            ' Keys are the process ids stored by GetExcelWindows, so pid must be the id of the
            ' process that owns the Excel window.
            If _appDic.ContainsKey(pid) Then
                Return _appDic(pid)
            Else
                Return Nothing
            End If
        Catch
            Return Nothing
        Finally
            ' Released entries stay in _appDic, so after this call only the returned entry's
            ' XlsApp should be used.
            For Each iPid In _appDic.Keys
                If Not iPid = pid Then
                    If _appDic(iPid) IsNot Nothing Then
                        Marshal.ReleaseComObject(_appDic(iPid).XlsApp)
                    End If
                End If
            Next
        End Try

    End Function
    Dim _currentApp As ExcelApplication
    Public ReadOnly Property CurrentExcelApp As ExcelApplication
        Get
            Try
                ' Uses this program's own process id, so a result comes back only when the code
                ' runs inside an Excel process that owns an XLMAIN window.
                _currentApp = GetExcelAppByPID(Process.GetCurrentProcess.Id)
                Return _currentApp
            Catch
                Return Nothing
            End Try

        End Get
    End Property

    Public Function CheckAppEnable() As String
        ' Enumerates again only when nothing is cached or the cached instance fails IsEnable.
        If _currentApp Is Nothing OrElse Not _currentApp.IsEnable Then
            _appDic.Clear()
            _currentApp = GetExcelAppByPID(Process.GetCurrentProcess.Id)
        End If
    End Function

    Function GetExcelWindows(ByVal hwnd As IntPtr, ByVal lParam As Integer) As Boolean
        Dim length As Integer = 0
        ' GetClassName fills this 255-character buffer and returns how many characters it copied,
        ' which trims the padding; when the call fails the length is 0 and the name is empty.
        Dim className As String = Space(255)
        Dim processId As Integer = 0
        length = GetClassName(hwnd, className, 255)
        className = className.Substring(0, length)
        If className = "XLMAIN" Then
            Dim windowObject As Object = Nothing
            ' Asks the window for its native object model; on success windowObject is set, and its
            ' application property leads to the application object that owns the window.
            Dim IID_IDispatch As New Guid("00020400-0000-0000-C000-000000000046")
            AccessibleObjectFromWindow(hwnd, &HFFFFFFF0, IID_IDispatch, windowObject)
            If windowObject IsNot Nothing Then
                ' Writes the owning process id into processId through ByRef; the thread id it
                ' returns is not used.
                GetWindowThreadProcessId(hwnd, processId)
                ' Only the first XLMAIN window found in each process is kept, so each Excel
                ' process appears once.
                If Not _appDic.ContainsKey(processId) Then
                    _appDic.Add(processId, New ExcelApplication(windowObject.application, processId))
                End If
            End If
        End If
        ' Returning True keeps the enumeration going over all windows.
        Return True
    End Function


End Module
