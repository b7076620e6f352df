Imports System.Xml.Serialization
Imports System.Runtime.InteropServices

Public Module Globals
    ' public access
    Public Const GRAPHICS_SIZE_WIDTH As Integer = 350
    Public Const GRAPHICS_SIZE_HEIGHT As Integer = 275
    Public Const AUTO_UPDATE_RATE As Int32 = 7
    
    ''' <summary>
    ''' Calculates the julian date based on a user-supplied date
    ''' </summary>
    ''' <param name="vDate">This is the user's formatted date.  Ex: 1/1/2000</param>
    ''' <returns>Julian date as an integer value.</returns>
    ''' <remarks>Julian Date as referenced here is the number of days from May 24, 1968 
    ''' to the date submitted by the user.  Later updates may consider to adjust
    ''' this function to be relative to years.</remarks>
    Public Function CalculateJulianDate(ByVal vDate As System.DateTime) As Integer
        ' calculate julian date
        ' Counts day boundaries from 05/24/1968 to vDate, so earlier dates give negative values.
        ' Ex: 1/1/2000 gives 11544.
        Return DateDiff(DateInterval.Day, #5/24/1968#, vDate)
    End Function

#Region "Windows Activation"
    ''' <summary>
    ''' Allows an application to rudely take the foreground window (should only be used in critical instances)
    ''' </summary>
    ''' <param name="hWnd">A handle to the window that should be activated</param>
    ''' <returns>Handle to the previously active window.</returns>
    Public Declare Function SetActiveWindow Lib "user32" (ByVal hWnd As IntPtr) As IntPtr
    <DllImport("user32", EntryPoint:="SwitchToThisWindow", SetLastError:=True)> _
    Public Sub SwitchToThisWindow(ByVal hWnd As IntPtr, ByVal fAltTab As Boolean)
    End Sub

    ''' <summary>
    ''' Allows an application to take the foreground window in the application using the Win32 API
    ''' activation calls.  Attempts to activate the process window for five-seconds, waiting
    ''' one-second in-between attempts, before stopping attempts to activate the application.
    ''' </summary>
    Public Sub ActivateWindow(ByVal processName As String)
        Try
            Dim ctr As Integer = 1
            Do
                ' Each of the five passes waits one second before trying, so the first attempt
                ' comes after one second.
                System.Threading.Thread.Sleep(1000)
                ' Window Activation
                Dim arrProcess() As Process = Process.GetProcessesByName(processName)
                ' A process that is not running yet is simply retried on the next pass.
                If arrProcess.Length > 0 Then
                    ' Only the first process returned for the name is activated.
                    Dim dwProcess As Process = arrProcess(0)
                    Dim hApp As IntPtr = dwProcess.MainWindowHandle
                    SetActiveWindow(hApp)
                    SwitchToThisWindow(hApp, True)
                End If
                ctr += 1
            Loop While ctr <= 5
        Catch err As Exception
            ' Any exception ends the remaining attempts; it is traced, not rethrown.
            Trace.Write(err)
        End Try
    End Sub
#End Region

End Module

Public Class Link
    Implements IComparable

    Friend _linkCaption As String
    Friend _linkUrl As String

    Public Sub New(ByVal cap As String, ByVal url As String)
        _linkCaption = cap
        _linkUrl = url
    End Sub

    Public ReadOnly Property Caption() As String
        Get
            Return _linkCaption
        End Get
    End Property

    Public ReadOnly Property URL() As String
        Get
            Return _linkUrl
        End Get
    End Property

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' Orders by caption using culture-sensitive string comparison; an argument that is not a
        ' Link throws.
        Return _linkCaption.CompareTo(CType(obj, Link).Caption)
    End Function
End Class
