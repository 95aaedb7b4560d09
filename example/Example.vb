''' <summary>
''' A form that uses the MouseGesture component as a program would. Given points "x,y" in the
''' form's client coordinates, it drags the right button through them and then closes itself;
''' with none it stays open for a real mouse.
''' </summary>
Public Class ExampleForm
	Inherits Form

	''' <summary>
	''' Sends synthetic mouse input. With MOUSEEVENTF_ABSOLUTE set, the screen point from
	''' PointToScreen is passed as dx and dy unchanged.
	''' </summary>
	Private Declare Sub mouse_event Lib "user32.dll" _
					(ByVal dwFlags As Integer, ByVal dx As Integer, ByVal dy As Integer, ByVal dwData As Integer, ByVal dwExtraInfo As UIntPtr)
	Const MOUSEEVENTF_MOVE = &H1
	Const MOUSEEVENTF_ABSOLUTE = &H8000
	Const MOUSEEVENTF_RIGHTDOWN = &H8
	Const MOUSEEVENTF_RIGHTUP = &H10

	''' <summary>
	''' The gesture component, the context menu and the close timer are all created inside this
	''' container.
	''' </summary>
	Private components As New System.ComponentModel.Container()
	Private WithEvents m_cGesture As New MouseGesture(components)
	Private WithEvents m_cMenu As New ContextMenuStrip(components)
	Private m_lblGesture As New Label() With {.Dock = DockStyle.Bottom}
	''' <summary>
	''' Holds the drag points in client coordinates. An empty array means no drag is sent, and the
	''' form waits for a real mouse.
	''' </summary>
	Private m_ptsPath() As Point

	Public Sub New(ByVal ptsPath() As Point)
		m_cMenu.Items.Add("Menu item")
		Me.ContextMenuStrip = m_cMenu
		Me.Controls.Add(m_lblGesture)
		m_ptsPath = ptsPath
	End Sub

	Protected Overrides Sub OnShown(ByVal e As EventArgs)
		MyBase.OnShown(e)
		If m_ptsPath.Length = 0 Then Exit Sub
		' The tests show that no gesture is recognised without an active form, so the form is
		' activated and pending messages are handled before any input is sent.
		Me.Activate()
		Application.DoEvents()
		For i As Integer = 0 To m_ptsPath.Length - 1
			Dim pt As Point = Me.PointToScreen(m_ptsPath(i))
			mouse_event(MOUSEEVENTF_MOVE Or MOUSEEVENTF_ABSOLUTE, pt.X, pt.Y, 0, UIntPtr.Zero)
			' The right button goes down only after the pointer reaches the first point, so every
			' later move counts as part of the drag.
			If i = 0 Then mouse_event(MOUSEEVENTF_RIGHTDOWN, 0, 0, 0, UIntPtr.Zero)
		Next
		mouse_event(MOUSEEVENTF_RIGHTUP, 0, 0, 0, UIntPtr.Zero)
		' Closing the form 1500 ms after the release ends Application.Run in Main.
		Dim tmrClose As New Timer(components) With {.Interval = 1500, .Enabled = True}
		AddHandler tmrClose.Tick, Sub() Me.Close()
	End Sub

	Private Sub m_cGesture_OnStart() Handles m_cGesture.OnStart
		Console.WriteLine("OnStart")
	End Sub

	Private Sub m_cGesture_OnMove(ByVal Count As Integer, ByVal enDirection As MouseGesture.Direction) Handles m_cGesture.OnMove
		Console.WriteLine("OnMove {0} {1}", Count, enDirection)
	End Sub

	Private Sub m_cGesture_OnEnd(ByVal enDirections() As MouseGesture.Direction) Handles m_cGesture.OnEnd
		' The directions are joined with commas, for example "DOWN,RIGHT".
		m_lblGesture.Text = String.Join(",", enDirections)
		Console.WriteLine("OnEnd {0} (Gesture(): {1})", m_lblGesture.Text, String.Join(",", m_cGesture.Gesture()))
	End Sub

	Private Sub m_cMenu_Opened(ByVal sender As Object, ByVal e As EventArgs) Handles m_cMenu.Opened
		Console.WriteLine("context menu opened")
	End Sub

	Public Shared Sub Main(ByVal args() As String)
		' Each argument is split at its comma, so "100,150" becomes Point(100,150). No arguments
		' gives an empty path, and a malformed argument throws before the form is created.
		Application.Run(New ExampleForm(Array.ConvertAll(args, Function(s) New Point(CInt(s.Split(","c)(0)), CInt(s.Split(","c)(1))))))
	End Sub
End Class
