''' <summary>
''' Drives MouseGesture on a real form with mouse_event, as a person's mouse would, through the
''' user32.dll stand-in.
''' </summary>
<TestFixture>
Public Class MouseGestureTests
	Private Declare Sub mouse_event Lib "user32.dll" _
					(ByVal dwFlags As Integer, ByVal dx As Integer, ByVal dy As Integer, ByVal dwData As Integer, ByVal dwExtraInfo As UIntPtr)
	Const MOUSEEVENTF_MOVE = &H1
	Const MOUSEEVENTF_ABSOLUTE = &H8000
	Const MOUSEEVENTF_RIGHTDOWN = &H8
	Const MOUSEEVENTF_RIGHTUP = &H10
	''' <summary>
	''' Passing IntPtr.Zero and the current thread id installs a WH_MOUSE hook that only sees this
	''' thread's mouse messages.
	''' </summary>
	Private Declare Function SetWindowsHookEx Lib "user32.dll" (ByVal idHook As Integer, ByVal HookProc As CallBack, ByVal hInstance As IntPtr, ByVal dwThreadId As Integer) As Integer
	Private Declare Function UnhookWindowsHookEx Lib "user32.dll" (ByVal hHook As Integer) As Boolean
	Private Delegate Function CallBack(ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer
	Const WH_MOUSE As Integer = 7
	Const WM_RBUTTONDOWN As Integer = &H204
	Const WM_RBUTTONUP As Integer = &H205

	Private m_frmTarget As Form
	Private m_blnMenuOpened As Boolean
	Private WithEvents m_cGesture As MouseGesture
	Private m_csEvents As New List(Of String)
	''' <summary>
	''' The delegate is kept in a field so it is not garbage collected while native code still holds
	''' the hook.
	''' </summary>
	Private m_cPassedProc As CallBack = AddressOf RecordPassed
	Private m_hPassedHook As Integer
	Private m_csPassed As New List(Of Integer)

	<SetUp>
	Public Sub SetUp()
		' The form sits at screen position 50,50 and is 400 by 400, so client points such as
		' 100,100 used by the drags fall inside it.
		m_frmTarget = New Form() With {.StartPosition = FormStartPosition.Manual, .Bounds = New Rectangle(50, 50, 400, 400)}
		m_frmTarget.ContextMenuStrip = New ContextMenuStrip()
		m_frmTarget.ContextMenuStrip.Items.Add("Menu item")
		' The menu opens only if the right button messages reach the form, so this flag shows
		' whether the component let the click through.
		AddHandler m_frmTarget.ContextMenuStrip.Opened, Sub() m_blnMenuOpened = True
		m_frmTarget.Show()
		m_frmTarget.Activate()
		Pump()
		' Anything raised while the form was shown is discarded, so each test starts empty.
		m_blnMenuOpened = False
		m_csEvents.Clear()
		m_csPassed.Clear()
		' This hook is installed before the component is created on the next line, which puts it
		' after the component in the chain.
		m_hPassedHook = SetWindowsHookEx(WH_MOUSE, m_cPassedProc, IntPtr.Zero, AppDomain.GetCurrentThreadId())
		m_cGesture = New MouseGesture()
	End Sub

	<TearDown>
	Public Sub TearDown()
		m_cGesture.Dispose()
		UnhookWindowsHookEx(m_hPassedHook)
		m_frmTarget.ContextMenuStrip.Close()
		m_frmTarget.Dispose()
		Pump()
	End Sub

	''' <summary>Lets X deliver what mouse_event sent.</summary>
	Private Sub Pump()
		' Thirty rounds of DoEvents with a 10 ms sleep give roughly 300 ms for the injected input
		' to arrive.
		For i As Integer = 1 To 30
			Application.DoEvents()
			Threading.Thread.Sleep(10)
		Next
	End Sub

	''' <summary>Presses the right button at the first point, moves through the others and releases it.</summary>
	Private Sub Drag(ByVal ParamArray pts() As Integer)
		' The arguments are read as x,y pairs. An odd count makes pts(i + 1) go out of range.
		For i As Integer = 0 To pts.Length - 1 Step 2
			Dim pt As Point = m_frmTarget.PointToScreen(New Point(pts(i), pts(i + 1)))
			mouse_event(MOUSEEVENTF_MOVE Or MOUSEEVENTF_ABSOLUTE, pt.X, pt.Y, 0, UIntPtr.Zero)
			If i = 0 Then mouse_event(MOUSEEVENTF_RIGHTDOWN, 0, 0, 0, UIntPtr.Zero)
		Next
		mouse_event(MOUSEEVENTF_RIGHTUP, 0, 0, 0, UIntPtr.Zero)
		Pump()
	End Sub

	''' <summary>Hooked before the component, so it sits after it in the chain and sees the right button messages that the component passes on to the form.</summary>
	Private Function RecordPassed(ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer
		If wParam.ToInt32() = WM_RBUTTONDOWN OrElse wParam.ToInt32() = WM_RBUTTONUP Then m_csPassed.Add(wParam.ToInt32())
		Return 0
	End Function

	Private Sub CloseMenu()
		m_frmTarget.ContextMenuStrip.Close()
		m_frmTarget.Activate()
		Pump()
	End Sub

	Private Function TakeEvents() As String
		' The list is cleared after joining, so each assert sees only the events since the
		' previous call. No events gives "".
		TakeEvents = String.Join(" | ", m_csEvents)
		m_csEvents.Clear()
	End Function

	Private Sub m_cGesture_OnStart() Handles m_cGesture.OnStart
		m_csEvents.Add("Start")
	End Sub

	Private Sub m_cGesture_OnMove(ByVal Count As Integer, ByVal enDirection As MouseGesture.Direction) Handles m_cGesture.OnMove
		m_csEvents.Add("Move " & Count & " " & enDirection.ToString())
	End Sub

	Private Sub m_cGesture_OnEnd(ByVal enDirections() As MouseGesture.Direction) Handles m_cGesture.OnEnd
		m_csEvents.Add("End " & String.Join(",", enDirections))
	End Sub

	<Test>
	Public Sub RightDragRaisesTheGesture()
		Drag(100, 100, 100, 150, 170, 150)
		' From 100,100 to 100,150 is 50 down, and then to 170,150 is 70 right.
		Assert.AreEqual("Start | Move 1 DOWN | Move 2 RIGHT | End DOWN,RIGHT", TakeEvents())
		Assert.AreEqual({MouseGesture.Direction.DOWN, MouseGesture.Direction.RIGHT}, m_cGesture.Gesture())
		Assert.IsFalse(m_blnMenuOpened)
		' An empty list means the component swallowed both right button messages during the
		' gesture.
		Assert.IsEmpty(m_csPassed)
	End Sub

	<Test>
	Public Sub PlainRightClickReachesTheForm()
		Drag(100, 100)
		Assert.AreEqual("", TakeEvents())
		Assert.IsTrue(m_blnMenuOpened)
		Assert.AreEqual({WM_RBUTTONDOWN, WM_RBUTTONUP}, m_csPassed)
		CloseMenu()
		Drag(100, 100, 100, 50)
		Assert.AreEqual("Start | Move 1 UP | End UP", TakeEvents())
	End Sub

	<Test>
	Public Sub MinMoveSetsTheStepOfAStroke()
		Assert.AreEqual(20, m_cGesture.MinMove)
		' At the default of 20, moves of 15 and of exactly 20 pixels raise nothing, so a move must
		' exceed MinMove.
		Drag(100, 100, 115, 100)
		Drag(100, 100, 120, 100)
		Assert.AreEqual("", TakeEvents())
		m_cGesture.MinMove = 10
		Drag(100, 100, 115, 100)
		Assert.AreEqual("Start | Move 1 RIGHT | End RIGHT", TakeEvents())
		' Both 9 and 51 are ignored, so MinMove stays 10.
		m_cGesture.MinMove = 9
		m_cGesture.MinMove = 51
		Assert.AreEqual(10, m_cGesture.MinMove)
	End Sub

	<Test>
	Public Sub HiddenOrDisposedComponentLetsTheMouseThrough()
		m_cGesture.Visible = False
		Drag(100, 100, 100, 150)
		Assert.AreEqual("", TakeEvents())
		Assert.IsTrue(m_blnMenuOpened)
		CloseMenu()
		m_cGesture.Visible = True
		Drag(100, 100, 100, 150)
		Assert.AreEqual("Start | Move 1 DOWN | End DOWN", TakeEvents())
		' After Dispose the same drag raises nothing.
		m_cGesture.Dispose()
		Drag(100, 100, 100, 150)
		Assert.AreEqual("", TakeEvents())
	End Sub

	<Test>
	Public Sub NoGestureWithoutAnActiveForm()
		m_frmTarget.Hide()
		Pump()
		Drag(100, 100, 100, 150)
		Assert.AreEqual("", TakeEvents())
	End Sub

	<Test>
	Public Sub DirectionIsTheDominantAxisAndATieIsSideways()
		' The steps are 5,-30 (UP), -30,30 (a tie, so LEFT), 5,30 (DOWN) and 30,30 (a tie, so
		' RIGHT).
		Drag(100, 100, 105, 70, 75, 100, 80, 130, 110, 160)
		Assert.AreEqual("Start | Move 1 UP | Move 2 LEFT | Move 3 DOWN | Move 4 RIGHT | End UP,LEFT,DOWN,RIGHT", TakeEvents())
	End Sub

	<Test>
	Public Sub RepeatedDirectionIsOneStroke()
		' Two moves of 30 to the right give a single RIGHT stroke.
		Drag(100, 100, 130, 100, 160, 100)
		Assert.AreEqual({MouseGesture.Direction.RIGHT}, m_cGesture.Gesture())
		Drag(100, 100, 130, 100, 130, 130, 160, 130)
		Assert.AreEqual({MouseGesture.Direction.RIGHT, MouseGesture.Direction.DOWN, MouseGesture.Direction.RIGHT}, m_cGesture.Gesture())
	End Sub

	<Test>
	Public Sub OnlyEightStrokesAreKept()
		' Ten strokes alternate RIGHT and DOWN. No Move is raised after the eighth, so only the
		' first eight are kept.
		Drag(100, 100, 130, 100, 130, 130, 160, 130, 160, 160, 190, 160, 190, 190, 220, 190, 220, 220, 250, 220, 250, 250)
		Assert.AreEqual(8, m_cGesture.Gesture().Length)
		StringAssert.EndsWith("Move 8 DOWN | End RIGHT,DOWN,RIGHT,DOWN,RIGHT,DOWN,RIGHT,DOWN", TakeEvents())
	End Sub

	<Test>
	Public Sub ToolboxBitmapIsEmbedded()
		' Checks that a bitmap resource named MouseGesture.bmp can be loaded beside the
		' MouseGesture type.
		Assert.IsNotNull(New ToolboxBitmapAttribute(GetType(MouseGesture), "MouseGesture.bmp").GetImage(GetType(MouseGesture)))
	End Sub
End Class
