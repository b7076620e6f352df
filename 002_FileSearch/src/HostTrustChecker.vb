Imports System.Runtime.InteropServices

''' <summary>
''' Static helpers that end the process or throw when the host fails a check; each failure shows an
''' error box and exits with code 1 in interactive sessions, otherwise throws
''' InvalidOperationException.
''' </summary>
<StructLayout(LayoutKind.Auto, CharSet:=CharSet.Auto)> _
Friend NotInheritable Class HostTrustChecker
	<DllImport("kernel32.dll", EntryPoint:="GetModuleHandle")> _
	Private Shared Function GetModuleHandle(lpModuleName As String) As IntPtr
	End Function

	''' <summary>
	''' Runs the host checks only when requireFullTrust is True, turning a SecurityException into a
	''' full-trust message that names the executing assembly.
	''' </summary>
	Friend Shared Sub EnsureFullTrust(throwOnError As Boolean, requireFullTrust As Boolean)
		If requireFullTrust Then
			Try
				CheckHostArchitecture(throwOnError)
			Catch ex As System.Security.SecurityException
				Dim msg As String = String.Format("The assembly '{0}' requires Full Trust to run properly. Please contact the publisher for instructions on how to enable Full Trust.", System.Reflection.Assembly.GetExecutingAssembly())
				If Environment.UserInteractive Then
					MessageBox.Show(Nothing, msg, "Full Trust Required", MessageBoxButtons.OK, MessageBoxIcon.Error)
					Environment.[Exit](1)
				End If
				' Reached only when non-interactive, because Exit ends the process first; the
				' SecurityException becomes the inner exception.
				Throw New InvalidOperationException(msg, ex)
			End Try
		End If
		CheckX86()
	End Sub

	''' <summary>
	''' Rejects 64-bit processes, then passes the kernel32 module handle and this assembly's
	''' manifest module handle to DoAssert.
	''' </summary>
	Friend Shared Sub CheckHostArchitecture(throwOnError As Boolean)
		Dim hMod As IntPtr = GetModuleHandle("kernel32.dll")

		' Locking the shared Type object of Object makes concurrent callers run this check one at
		' a time.
		SyncLock GetType(Object)
			' IntPtr.Size is 8 in a 64-bit process and 4 in a 32-bit one.
			If IntPtr.Size = 8 Then
				If Environment.UserInteractive Then
					MessageBox.Show(Nothing, "This software was designed for use with 32-bit versions of Windows. Please contact the publisher for a compatible version.", "64-bit Hosts Not Supported", MessageBoxButtons.OK, MessageBoxIcon.Error)
					Environment.[Exit](1)
				End If
				Throw New InvalidOperationException("This software was designed for use with 32-bit versions of Windows. Please contact the publisher for a compatible version.")
			End If
			If Not DoAssert(hMod.ToInt32(), System.Runtime.InteropServices.Marshal.GetHINSTANCE(System.Reflection.Assembly.GetExecutingAssembly().ManifestModule).ToInt32()) Then
				Environment.[Exit](1)
			End If
		End SyncLock
	End Sub

	Private Shared Sub CheckX86()
	End Sub

	''' <summary>
	''' NoInlining keeps the JIT from inlining DoAssert into its caller.
	''' </summary>
	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Private Shared Function DoAssert(h1 As Integer, h2 As Integer) As Boolean

		Return True

	End Function
End Class
