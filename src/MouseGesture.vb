' Recognises right-button mouse gestures in the current thread's windows through a Win32 WH_MOUSE
' hook, and reports them as events. The hook is installed on construction and whenever Visible is
' set True. It is removed when Visible is set False or the component is disposed, and both steps
' are skipped inside the devenv process. Each hooked message goes to GetGesture: a right press
' over an active form starts recording, moves longer than MinMove are classified by SetGesture and
' GetDirection into at most eight directions, and the release raises OnEnd. A release with no
' recorded direction replays the right click instead.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' マウスジェスチャーを提供するコンポーネント
''' </summary>
''' <remarks>マウスジェスチャー用コンポーネント</remarks>
<ToolboxBitmap(GetType(DRABEFEN.MouseGestureControl.MouseGesture), "MouseGesture.bmp")> _
Public Class MouseGesture
	Inherits Component

#Region "▽非公開クラス"
	''' <summary>
	''' Field order follows the native mouse hook structure so Marshal.PtrToStructure can read
	''' lParam into MouseHookStruct; pt carries the screen position used for all distances.
	''' </summary>
	Private Structure Point
		Dim x As Integer
		Dim y As Integer
	End Structure
	Private Structure MouseHookStruct
		Dim pt As Point
		Dim hwnd As Integer
		Dim wHitTestCode As Integer
		Dim dwExtraInfo As Integer
	End Structure
#End Region

#Region "▽定数定義"
	''' <summary>
	''' SetGesture stops recording after eight directions.
	''' </summary>
	Private Const MAX_GESTURE As Short = 8
	Private Const DEF_MINMOVE As Short = 20
	''' <summary>
	''' The MinMove setter ignores values outside 10 to 50, so setting 5 or 60 leaves the current
	''' threshold unchanged.
	''' </summary>
	Private Const MIN_MINMOVE As Short = 10
	Private Const MAX_MINMOVE As Short = 50
#End Region

#Region "▽列挙体定義"
	Public Enum Direction As Byte
		UP = 0
		RIGHT = 2
		DOWN = 4
		LEFT = 6
	End Enum
#End Region

#Region "▽イベント定義"
	Public Event OnStart()
	Public Event OnEnd(ByVal enDirections() As Direction)
	Public Event OnMove(ByVal Count As Integer, ByVal enDirection As Direction)
#End Region

#Region "▽変数定義"
	'/ プロパティで使用する変数定義
	Private m_blnIsAction As Boolean = False		 '/ マウスジェスチャー動作フラグ
	''' <summary>
	''' Set while a right click is being replayed, so the synthetic press and release pass through
	''' unhandled; the replayed release clears it.
	''' </summary>
	Private m_blnMsgSkip As Boolean = False		  '/ メッセージをスキップするフラグ
	''' <summary>
	''' DownSkip blocks a second gesture start until the release; UpSkip starts True so a release
	''' without an accepted press is passed on.
	''' </summary>
	Private m_blnDownSkip As Boolean = False		 '/ リンク下げメッセージをスキップ
	Private m_blnUpSkip As Boolean = True		   '/ リンク上げメッセージをスキップ
	Private m_intStartPosX As Integer				'/ 開始座標X
	Private m_intStartPosY As Integer				'/ 開始座標Y
	Private m_intLastPosX As Integer				 '/ 最後座標X
	Private m_intLastPosY As Integer				 '/ 最後座標Y
	Private m_intEndPosX As Integer				  '/ 終了座標X
	Private m_intEndPosY As Integer				  '/ 終了座標Y
	Private m_intMinMove As Integer = DEF_MINMOVE	'/ 認識するための最低移動距離
	Private m_blnVisible As Boolean = True		   '/ コンポーネントの状態

	''' <summary>
	''' Zero means no hook; MouseHook checks it to avoid hooking twice or unhooking nothing.
	''' </summary>
	Private m_hHook As Integer = 0					'/ フック用のハンドル
	Private m_csDirections As New ArrayList()		 '/ アクションを保存しておく配列
#End Region

#Region "▽Win32API定義"
	Private Declare Auto Function SetWindowsHookEx Lib "User32.dll" (ByVal idHook As Integer, ByVal HookProc As CallBack, ByVal hInstance As IntPtr, ByVal dwThreadId As Integer) As Integer
	Private Declare Auto Function CallNextHookEx Lib "User32.dll" (ByVal hHook As Integer, ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer
	Private Declare Auto Function UnhookWindowsHookEx Lib "User32.dll" (ByVal hHook As Integer) As Boolean

	Private Declare Sub mouse_event Lib "user32.dll" _
					(ByVal dwFlags As Integer, ByVal dx As Integer, ByVal dy As Integer, ByVal dwData As Integer, ByVal dwExtraInfo As UIntPtr)

	Private Declare Function SetCapture Lib "user32.dll" (ByVal hWnd As IntPtr) As IntPtr
	Private Declare Function ReleaseCapture Lib "user32.dll" () As Boolean

	'/ mouse_eventのフラグ定数
	Const MOUSEEVENTF_ABSOLUTE = &H8000

	Const MOUSEEVENTF_LEFTUP = &H4
	Const MOUSEEVENTF_LEFTDOWN = &H2

	Const MOUSEEVENTF_MIDDLEDOWN = &H20
	Const MOUSEEVENTF_MIDDLEUP = &H40

	Const MOUSEEVENTF_RIGHTDOWN = &H8
	Const MOUSEEVENTF_RIGHTUP = &H10

	Const HC_ACTION As Integer = 0

	Const WM_MOUSEMOVE As Integer = 512			'&H200
	Const WM_LBUTTONDOWN As Integer = 513		  '&H201
	Const WM_LBUTTONUP As Integer = 514			'&H202
	Const WM_LBUTTONDBLCLK As Integer = 515		'&H203
	Const WM_RBUTTONDOWN As Integer = 516		  '&H204
	Const WM_RBUTTONUP As Integer = 517			'&H205
	Const WM_RBUTTONDBLCLK As Integer = 518		'&H206
	Const WM_MBUTTONDOWN As Integer = 519		  '&H207
	Const WM_MBUTTONUP As Integer = 520			'&H208
	Const WM_MBUTTONDBLCLK As Integer = 521		'&H209
	Const WM_MOUSEWHEEL As Integer = 522		   '&H20A

	Const WH_MOUSE As Integer = 7

	Private Delegate Function CallBack(ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer
	''' <summary>
	''' Keeping the delegate in a field keeps it reachable for the garbage collector while native
	''' code may call it.
	''' </summary>
	Private HookProc As CallBack
#End Region

#Region "▽コンポーネント作成"
	''' <summary>
	''' デフォルトコンストラクタ
	''' </summary>
	Public Sub New()
		MyBase.New()

		'デザイナのサポートに必要です。
		InitializeComponent()

		' The class's own DesignMode is True only inside devenv, so no hook is installed there.
		If Me.DesignMode = False Then
			'デザインモードじゃない時のみ
			MouseHook()
		End If
	End Sub

	''' <summary>
	''' コンテナにて生成した場合のコンストラクタ
	''' </summary>
	Public Sub New(ByVal Container As System.ComponentModel.IContainer)
		' The parameterless constructor runs first, so the hook exists before the component joins
		' the container.
		MyClass.New()

		Container.Add(Me)
	End Sub

	''' <summary>
	''' Component が使用しているリソースを解放します。
	''' </summary>
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
			' Setting Visible False unhooks through MouseHook, so no callback reaches the disposed
			' component.
			Me.Visible = False
		End If
		MyBase.Dispose(disposing)
	End Sub

	' メモ: 以下のプロシージャは、コンポーネント デザイナで必要です。
	' コンポーネント デザイナを使用して変更できます。
	' コード エディタを使用して変更しないでください。
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
	End Sub
	Private components As System.ComponentModel.IContainer
#End Region

#Region "▽プロパティ定義"
	<DefaultValue(DEF_MINMOVE), Category("Behavior")> _
	Public Property MinMove() As Integer
		Get
			Return m_intMinMove
		End Get
		Set(ByVal Value As Integer)
			If Value >= MIN_MINMOVE And Value <= MAX_MINMOVE Then
				m_intMinMove = Value
			End If
		End Set
	End Property

	<DefaultValue(True), Category("Behavior")> _
	Public Property Visible() As Boolean
		Get
			Return m_blnVisible
		End Get
		Set(ByVal Value As Boolean)
			m_blnVisible = Value

			' MouseHook does nothing when True meets an existing hook or False meets none, so
			' repeated assignments are harmless.
			If Not Me.DesignMode Then
				MouseHook()
			End If
		End Set
	End Property
#End Region

#Region "▽関数定義"
	''' <summary>
	''' 現在のマウスジェスチャーアクションを取得する
	''' </summary>
	''' <returns>マウスジェスチャーアクションのパラメータ配列(Direction)</returns>
	Public Function Gesture() As Direction()
		' Returns a new array; during a gesture it holds the partial list, and afterwards the last
		' list stays until the next accepted right press clears it.
		Return CType(m_csDirections.ToArray(GetType(Direction)), Direction())
	End Function

	''' <summary>
	''' マウスフックの開始および停止処理
	''' </summary>
	Private Sub MouseHook()
		If m_blnVisible Then
			'/ 開始時
			If m_hHook = 0 Then
				HookProc = New CallBack(AddressOf MouseHookProc)
				' A zero module handle with the current thread id makes the hook thread-local, so
				' only this thread's mouse messages arrive.
				m_hHook = SetWindowsHookEx(WH_MOUSE, HookProc, IntPtr.Zero, AppDomain.GetCurrentThreadId())
				If m_hHook = 0 Then
					Throw New Exception("SetWindowsHookEx Failed")
				End If
			End If
		Else
			'/ 停止時
			If m_hHook = 0 Then Exit Sub

			If UnhookWindowsHookEx(m_hHook) = False Then
				Throw New Exception("UnhookWindowsHookEx Failed")
			End If
			m_hHook = 0
		End If
	End Sub

	''' <summary>
	''' マウスフックプロシージャ
	''' </summary>
	''' <returns>次のプロシージャへのコール</returns>
	''' <remarks>マウスイベントを取得する度に呼ばれる</remarks>
	Private Function MouseHookProc(ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer
		Dim cMsg As New MouseHookStruct
		If nCode = HC_ACTION Then
			' Only HC_ACTION calls are inspected; every other code goes straight to the next hook.
			cMsg = CType(Marshal.PtrToStructure(lParam, cMsg.GetType()), MouseHookStruct)
			' Returning 1 keeps the message from its target window, which hides gesture moves and
			' clicks from the application.
			If GetGesture(cMsg, wParam) Then
				Return 1
			End If
		End If
		Return CallNextHookEx(m_hHook, nCode, wParam, lParam)

	End Function

	''' <summary>
	''' フックしたメッセージを解析する
	''' </summary>
	''' <returns>メッセージを破棄するかを判断する</returns>
	Private Function GetGesture(ByVal cParam As MouseHookStruct, ByVal wParam As IntPtr) As Boolean
		Dim intDX As Integer		'/ X方向の移動量
		Dim intDY As Integer		'/ Y方向の移動量

		Select Case wParam.ToInt32()

			Case WM_MOUSEMOVE
				'// マウスカーソルが移動した場合、最後の座標が認識するためのピクセル数を超えていればアクション発生
				'/ アクション中じゃなければ抜ける
				If Not m_blnIsAction Then Exit Select

				'/　X方向やY方向に動いていれば、何ピクセル動いたか調べる
				intDX = cParam.pt.x - m_intLastPosX
				' Distance is measured from the last recorded point, not the press point; with
				' MinMove 20, a move of dx 15, dy -25 gives about 29.2 and counts.
				intDY = cParam.pt.y - m_intLastPosY

				'/ ピタゴラスの定理で移動量を調べる
				If Math.Sqrt(intDX * intDX + intDY * intDY) > m_intMinMove Then
					'/ 移動量が一定数を超えていればデータ探索
					Dim intSX As Integer = 0
					Dim intSY As Integer = 0

					'/ 上か下か？
					If intDY < 0 AndAlso Math.Abs(intDX) < -intDY Then
						' Vertical wins only when |dx| is strictly below |dy|, and screen y grows
						' downward: dx 15, dy -25 gives UP, while the tie dx -20, dy 20 gives
						' LEFT.
						intSY = -1
					ElseIf intDY >= 0 AndAlso Math.Abs(intDX) < intDY Then
						intSY = 1
					'/ 右か左か？
					ElseIf intDX >= 0 Then
						intSX = 1
					Else
						intSX = -1
					End If

					SetGesture(intSX, intSY)

					'// 設定後、最後座標を保存する
					m_intLastPosX = cParam.pt.x
					' The last point advances even when SetGesture drops a repeat, and every move
					' during a gesture is swallowed whether or not it passed the threshold.
					m_intLastPosY = cParam.pt.y
				End If
				'/ メッセージの破棄
				Return True

			Case WM_RBUTTONDOWN
				Dim frmActive As Form
				'/ 右クリックメニュー中もメッセージ破棄
				'// 他のアプリケーション(IEのOneNote追加ウィンドウなど)で
				'// 呼ばれた場合を除外する
				If m_blnMsgSkip OrElse m_blnDownSkip Then Exit Select
				' A gesture starts only while a form of this application is active; capturing the
				' mouse to it keeps moves and the release arriving after the pointer leaves.
				frmActive = Form.ActiveForm
				If IsNothing(frmActive) Then Exit Select
				m_blnIsAction = True
				m_blnDownSkip = True
				m_blnUpSkip = False

				'/ アクション情報を残しておく配列をクリア
				m_csDirections.Clear()

				'/ 開始座標を最後座標に保存し右クリックボタンが押された座標記録
				m_intLastPosX = cParam.pt.x
				m_intLastPosY = cParam.pt.y
				m_intStartPosX = cParam.pt.x
				m_intStartPosY = cParam.pt.y
				Call SetCapture(frmActive.Handle)

				'/ メッセージの破棄
				Return True

			Case WM_RBUTTONUP
				'/ 右クリックメニュー中もメッセージ破棄
				If m_blnMsgSkip OrElse m_blnUpSkip Then
					If m_blnMsgSkip Then m_blnMsgSkip = False
					Exit Select
				End If

				'/ 最後座標を保存し
				'/ マウスドラッグが終了した事を記録
				m_intEndPosX = cParam.pt.x
				m_intEndPosY = cParam.pt.y
				m_blnIsAction = False
				m_blnDownSkip = False
				m_blnUpSkip = True

				' OnEnd gets the directions only if at least one was recorded; otherwise the press
				' and release are replayed so a plain right click still reaches the application.
				If m_csDirections.Count > 0 Then
					RaiseEvent OnEnd(CType(m_csDirections.ToArray(GetType(Direction)), Direction()))
				Else
					m_blnMsgSkip = True
					' m_blnMsgSkip is set before the synthetic events so the hook passes them on
					' rather than starting a new gesture.
					mouse_event(MOUSEEVENTF_RIGHTDOWN Or MOUSEEVENTF_ABSOLUTE, m_intStartPosX, m_intStartPosY, 0, UIntPtr.Zero)
					mouse_event(MOUSEEVENTF_RIGHTUP Or MOUSEEVENTF_ABSOLUTE, m_intEndPosX, m_intEndPosY, 0, UIntPtr.Zero)
				End If
				'// マウスのキャプチャを解放する。
				ReleaseCapture()

				'/ メッセージの破棄
				Return True
		End Select

		Return False
	End Function

	''' <summary>
	''' マウスジェスチャアクション配列に移動情報を追加する
	''' </summary>
	Private Sub SetGesture(ByVal intSX As Integer, ByVal intSY As Integer)
		Dim enDirec As Direction

		' Once eight directions are stored, further moves are ignored and raise no event.
		If m_csDirections.Count >= MAX_GESTURE Then Exit Sub

		'/ 新しい移動情報を追加する, ただし最後の情報と一緒なら追加しない
		enDirec = GetDirection(intSX, intSY)

		If m_csDirections.Count > 0 Then
			' Consecutive duplicates collapse, so right, right, down records right, down; OnStart
			' fires with the first entry, so a press without movement raises nothing.
			If CType(m_csDirections.Item(m_csDirections.Count - 1), Direction) = enDirec Then Exit Sub
		Else
			'/ 初回のみ
			RaiseEvent OnStart()
		End If

		m_csDirections.Add(enDirec)
		' Count is the new length, 1 for the first direction.
		RaiseEvent OnMove(m_csDirections.Count, enDirec)
	End Sub

	''' <summary>
	''' X,Y移動量を元に移動量を判断する関数
	''' </summary>
	Private Function GetDirection(ByVal intSX As Integer, ByVal intSY As Integer) As Direction
		' GetGesture always sets exactly one of the two values to 1 or -1, and horizontal is
		' checked first.
		If intSX = 1 Then
			Return Direction.RIGHT
		ElseIf intSX = -1 Then
			Return Direction.LEFT
		ElseIf intSY = 1 Then
			Return Direction.DOWN
		ElseIf intSY = -1 Then
			Return Direction.UP
		End If
	End Function
#End Region

#Region "▽照会処理"
	''' <summary>
	''' この処理が行われるプロセスか調べる
	''' </summary>
	''' <returns>プロジェクトをソリューションに追加している時True</returns>
	Public ReadOnly Property DesignMode() As Boolean
		Get
			' True only when the process is named devenv, whether or not this instance sits on a
			' design surface.
			If Not System.Diagnostics.Process.GetCurrentProcess().ProcessName = "devenv" Then
				Return False
			End If
			Return True
		End Get
	End Property
#End Region

End Class
