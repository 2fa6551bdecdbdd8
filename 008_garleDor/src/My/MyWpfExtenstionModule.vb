' Supplies the My.Application, My.Computer, My.User, My.Log and My.Windows shortcuts for a WPF
' application. Computer, User, Log and Windows come from ThreadSafeObjectProvider fields, which
' lazily create one instance per thread. The MyGroupCollection attribute on MyWindows makes each
' Window type in the project a property of My.Windows. Reading such a property goes through
' Create__Instance__, and assigning Nothing to it goes through Dispose__Instance__.
Option Explicit On
Option Infer On
Option Strict On

Imports Microsoft.VisualBasic.CompilerServices
Imports Microsoft.VisualBasic.ApplicationServices

Namespace My
<Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
Module MyWpfExtenstionModule

	Private ReadOnly m_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)

	Private ReadOnly m_User As New ThreadSafeObjectProvider(Of User)

	Private ReadOnly m_MyWindows As New ThreadSafeObjectProvider(Of MyWindows)

	Private ReadOnly m_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)

	Friend ReadOnly Property Application As garleDor.Application
		Get
			' CType throws if the current application object is not a garleDor.Application.
			Return CType(Global.System.Windows.Application.Current, garleDor.Application)
		End Get
	End Property

	Friend ReadOnly Property Computer As Global.Microsoft.VisualBasic.Devices.Computer
		Get
			Return m_Computer.GetInstance()
		End Get
	End Property

	Friend ReadOnly Property User As User
		Get
			Return m_User.GetInstance()
		End Get
	End Property

	Friend ReadOnly Property Log As Global.Microsoft.VisualBasic.Logging.Log
		Get
			Return m_Log.GetInstance()
		End Get
	End Property

	Friend ReadOnly Property Windows As MyWindows
		<Global.System.Diagnostics.DebuggerHidden()>
		Get
			Return m_MyWindows.GetInstance()
		End Get
	End Property

	<Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
	<Global.Microsoft.VisualBasic.MyGroupCollection("System.Windows.Window", "Create__Instance__", "Dispose__Instance__", "My.MyWpfExtenstionModule.Windows")>
	Friend NotInheritable Class MyWindows

		''' <summary>
		''' Being thread-static, each thread has its own table, which stays Nothing until that
		''' thread first creates a window, hence the check below.
		''' </summary>
		<Global.System.ThreadStatic()>
		Private Shared m_WindowBeingCreated As Global.System.Collections.Hashtable

		<Global.System.Diagnostics.DebuggerHidden()>
		<Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
		Public Sub New()
			MyBase.New()
		End Sub

		<Global.System.Diagnostics.DebuggerHidden()>
		Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal Instance As T) As T
			If Instance Is Nothing Then
				If m_WindowBeingCreated IsNot Nothing Then
					' A window constructor that reads My.Windows for its own type finds that type
					' still marked here, so it gets this exception instead of endless recursion.
					If m_WindowBeingCreated.ContainsKey(GetType(T)) Then
						Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
					End If
				Else
					m_WindowBeingCreated = New Global.System.Collections.Hashtable()
				End If
				m_WindowBeingCreated.Add(GetType(T), Nothing)
				Dim createdWindow As T
				Try
					createdWindow = New T()
				Finally
					m_WindowBeingCreated.Remove(GetType(T))
				End Try
				Return createdWindow
			Else
				' An existing instance is returned as is, so repeated reads give the same window
				' until it is reset to Nothing.
				Return Instance
			End If
		End Function

		<Global.System.Diagnostics.DebuggerHidden()>
		Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
			' Only the cached reference is cleared, so the next read builds a new window; the
			' window itself is not closed here.
			instance = Nothing
		End Sub

		<Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
		Public Overrides Function Equals(ByVal o As Object) As Boolean
			Return MyBase.Equals(o)
		End Function

		<Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
		Public Overrides Function GetHashCode() As Integer
			Return MyBase.GetHashCode()
		End Function

		<Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
		Friend Overloads Function [GetType]() As Global.System.Type
			Return GetType(MyWindows)
		End Function

		<Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
		Public Overrides Function ToString() As String
			Return MyBase.ToString()
		End Function
	End Class
End Module
End Namespace
