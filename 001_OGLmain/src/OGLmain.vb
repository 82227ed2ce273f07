' Lets the user pick a Safran .Inp text file, parses its marked blocks (title, subtitle, control,
' units, nodes, elements, sections) into the shared SafranInput object, then displays the result.
' Display passes two vectors to ClassMakeData.MakeModelData and hands the same vectors to the
' ClassOpenGL wrapper, first to InitOpenGL and then to SetRange. ShowModel follows the same
' read-build-display path for a caller's file and panel. ModelReDraw rebuilds from the data
' already held, without reading a file. The form also wires every nested text box, radio button
' and check box to set a change flag, and makes Enter move focus between controls.
Imports System.Runtime.InteropServices
Imports OpenTK.Graphics.OpenGL4

Imports Parts3D.Structure
Imports OpenTK

Public Class OGLmain

	''' <summary>
	''' A single wrapper instance serves the menu, ShowModel and ModelReDraw, and each of them calls
	''' InitOpenGL on it again.
	''' </summary>
	Dim gl As New ClassOpenGL

	''' <summary>
	''' While True, the text and check handlers return at once and leave ModelDataChangeFlag
	''' unchanged.
	''' </summary>
	Dim frmLoadingFlag As Boolean
	Dim ModelDataChangeFlag As Boolean = False

	''' <summary>
	''' These bounds are used only by the menu open path; ShowModel and ModelReDraw declare local
	''' vectors of the same names.
	''' </summary>
	Dim ModelMin As Vector3 = New Vector3
	Dim ModelMax As Vector3 = New Vector3

	Private Sub OGLmain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		'--------------------------------------------------------------------------------
		'機能：フォームのロード時処理
		'引数：なし
		'戻値：なし
		'備考：なし
		'--------------------------------------------------------------------------------

		Call Me.SetEvent(Me.Controls)

		' Lets the form's KeyDown and KeyPress handlers see Enter before the focused control does.
		KeyPreview = True
	End Sub

	Private Sub OGLmain_Resize(sender As Object, e As EventArgs) Handles Me.Resize
		'--------------------------------------------------------------------------------
		'機能：サイズ変更時処理
		'引数：なし
		'戻値：なし
		'備考：なし
		'--------------------------------------------------------------------------------

		Dim lngWidth As Long, lngHeight As Long

		'幅と高さの取得
		lngWidth = Me.Width - 19 '枠の分を考慮
		' The panel is resized only when both sizes exceed 100: a 300 by 120 form gives 281 by 77,
		' so the panel keeps its size.
		lngHeight = Me.Height - 43 '枠とメニュー分を考慮

		If lngWidth > 100 And lngHeight > 100 Then
			'幅と高さの設定
			Panel1.Width = lngWidth
			Panel1.Height = lngHeight

		End If

	End Sub

	Private Sub 開くOToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles 開くOToolStripMenuItem1.Click
		'--------------------------------------------------------------------------------
		'機能：メニュー[ファイル⇒開く]押下処理
		'引数：なし
		'戻値：なし
		'備考：なし
		'--------------------------------------------------------------------------------

		Dim strFile As String = ""

		Dim OFD As New OpenFileDialog()

		'InitialDirectory プロパティ
		'初期表示するディレクトリを指定する
		'指定しない（空文字列）の時はカレントディレクトリ

		'Filter プロパティ
		'[ファイルの種類]に表示される選択肢を指定する
		'指定しないとすべてのファイルが表示される
		OFD.Filter = _
			"SafranのInpファイル(*.Inp)|*.Inp|すべてのファイル(*.*)|*.*"

		'FilterIndex プロパティ
		'はじめに選択されるファイルの種類のインデックス。1から始めないといけない
		OFD.FilterIndex = 1

		'Title プロパティ
		'勝手にタイトルとして「開く」とか入っているので必要に応じて設定する
		OFD.Title = "開くファイルを選択してください"

		'RestoreDirectory プロパティ
		'ダイアログが閉じる前に現在のディレクトリを復元するときは
		'true、復元しないときはfalse
		'2014.05.13 カレントディレクトリは極力動かさないように
		OFD.RestoreDirectory = True

		'ファイルが存在しない時に警告を表示する　2023.09.15
		OFD.CheckFileExists = True

		'ディレクトリが存在しない時に警告を表示する　2023.09.15
		OFD.CheckPathExists = True

		'ダイアログを表示する
		If OFD.ShowDialog() = DialogResult.OK Then
			'OKボタンがクリックされたとき、選択されたファイル名を取得する
			strFile = OFD.FileName


			' Only a return of 0 rebuilds the view. If the file opened but parsing failed,
			' SafranInput's lists are already cleared while the old picture stays on screen.
			If ReadSafranInputData(strFile) = 0 Then
				ClassMakeData.MakeModelData(ModelMin, ModelMax)

				gl.InitOpenGL(Me, Me.Panel1, ModelMin, ModelMax, DockStyle.None)
				gl.SetRange(ModelMin, ModelMax)
			End If
		End If

	End Sub

	Public Sub ShowModel(p As String, pnl As Panel)
		If ReadSafranInputData(p) = 0 Then
			' These locals hide the form's ModelMin and ModelMax fields, so a call here leaves the
			' fields as the menu path last set them.
			Dim ModelMin As New Vector3
			Dim ModelMax As New Vector3

			ClassMakeData.MakeModelData(ModelMin, ModelMax)

			gl.InitOpenGL(Me, pnl, ModelMin, ModelMax, DockStyle.None)
			gl.SetRange(ModelMin, ModelMax)
		End If

	End Sub
	Public Sub ModelReDraw(pnl As Panel)
		Dim ModelMin As New Vector3
		Dim ModelMax As New Vector3

		' Works from whatever SafranInput currently holds, then RedrawOpenGL repaints with the
		' rebuilt model.
		ClassMakeData.MakeModelData(ModelMin, ModelMax)
		gl.InitOpenGL(Me, pnl, ModelMin, ModelMax, DockStyle.None)
		gl.SetRange(ModelMin, ModelMax)


		gl.RedrawOpenGL()

	End Sub

	Public Sub ResetPerspective()
		gl.ResetPerspective()
	End Sub

	''' <summary>
	''' Returns -1 if the file cannot be opened or read, otherwise 0 after reading to end of file.
	''' Once the file is open, its records replace those held in SafranInput's lists.
	''' </summary>
	Private Function ReadSafranInputData(FilePath) As Integer
		Dim sAry() As String 'データ分解
		Dim sRead As String = "" 'ファイル読込
		' Reserves an unused file number for the legacy FileOpen, LineInput and FileClose calls
		' below.
		Dim FileNo As Integer = FreeFile()
		Dim Node As ClassSafran.ClsNode
		Dim Elem As ClassSafran.ClsElem
		Dim Sect As ClassSafran.ClsSect

		Try
			' An open failure returns -1 before any list is cleared, so the data from the last
			' read stays intact.
			FileOpen(FileNo, FilePath, OpenMode.Input)
		Catch ex As Exception
			Return -1
		End Try

		SafranInput.Node.Clear()
		SafranInput.Elem.Clear()
		SafranInput.Sect.Clear()

		Try
		' Each pass reads one line. A line that starts with a marker pulls its own data lines, and
		' any other line is skipped. The end-of-file test runs only after a whole block has been
		' consumed.
		Do
			sRead = LineInput(FileNo)

			' InStr is 1-based, so a value of 1 means the line begins with the marker.
			If InStr(sRead, "@TITL") = 1 Then '
				sRead = LineInput(FileNo)
				SafranInput.Title = sRead
			ElseIf InStr(sRead, "@SUBT") = 1 Then '
				sRead = LineInput(FileNo)
				SafranInput.SubTitle = sRead
			ElseIf InStr(sRead, "@CONT") = 1 Then '
				sRead = LineInput(FileNo)
				sAry = Split(sRead, ",")
				' A three-field line has no inclined-roller value, so "1,5,0" gives AnaType 1,
				' InclinedRoller 0, MaxLoadNum 5 and PrintOut 0. With four fields, the second one
				' is InclinedRoller. Fewer than four fields in the Else branch raises an index
				' error, which is caught and returns -1.
				If sAry.Count() = 3 Then
					SafranInput.AnaType = Val(sAry(0))
					SafranInput.InclinedRoller = 0
					SafranInput.MaxLoadNum = Val(sAry(1))
					SafranInput.PrintOut = Val(sAry(2))
				Else
					SafranInput.AnaType = Val(sAry(0))
					SafranInput.InclinedRoller = Val(sAry(1))
					SafranInput.MaxLoadNum = Val(sAry(2))
					SafranInput.PrintOut = Val(sAry(3))
				End If
			ElseIf InStr(sRead, "@UNIT") = 1 Then 'Unit
				sRead = LineInput(FileNo)
				sAry = Split(sRead, ",")
				' Same pattern as @CONT: a three-field line sets AnaOutputUnit to 0, and a fourth
				' field supplies it.
				If sAry.Count = 3 Then
					SafranInput.InputUnit = Val(sAry(0))
					SafranInput.OutputUnit = Val(sAry(1))
					SafranInput.Gfactor = Val(sAry(2))
					SafranInput.AnaOutputUnit = 0
				Else
					SafranInput.InputUnit = Val(sAry(0))
					SafranInput.OutputUnit = Val(sAry(1))
					SafranInput.Gfactor = Val(sAry(2))
					SafranInput.AnaOutputUnit = Val(sAry(3))
				End If
			ElseIf InStr(sRead, "@NODE") = 1 Then '
				Do
					sRead = LineInput(FileNo)
					sAry = Split(sRead, ",")
					' Val returns 0 for "0", for a blank line or for text that does not start with
					' a number, so any of these ends the node block. That line is consumed and not
					' re-tested as a marker.
					If Val(sAry(0)) = 0 Then Exit Do
					Node = New ClassSafran.ClsNode
					Node.No = Val(sAry(0))
					' Coordinates are multiplied by 1000, so 1.5 is stored as 1500. The U, V and T
					' values are stored unscaled.
					Node.x = Val(sAry(1)) * 1000
					Node.y = Val(sAry(2)) * 1000
					Node.U = Val(sAry(3))
					Node.V = Val(sAry(4))
					Node.T = Val(sAry(5))
					SafranInput.Node.Add(Node)
				Loop
			ElseIf InStr(sRead, "@ELEM") = 1 Then 'ELEM
				Do
					sRead = LineInput(FileNo)
					sAry = Split(sRead, ",")
					' An element line needs seven fields, and a shorter one throws and makes the
					' whole read return -1.
					If Val(sAry(0)) = 0 Then Exit Do
					Elem = New ClassSafran.ClsElem
					Elem.No = Val(sAry(0))
					Elem.NodeI = Val(sAry(1))
					Elem.NodeJ = Val(sAry(2))
					Elem.CondI = Val(sAry(3))
					Elem.CondJ = Val(sAry(4))
					Elem.SectNo = Val(sAry(5))
					Elem.RigidNo = Val(sAry(6))
					SafranInput.Elem.Add(Elem)
				Loop
			ElseIf InStr(sRead, "@SECT") = 1 Then 'sect
				Do
					sRead = LineInput(FileNo)
					sAry = Split(sRead, ",")
					' A section line needs at least nine fields, from the number through G.
					If Val(sAry(0)) = 0 Then Exit Do
					Sect = New ClassSafran.ClsSect
					Sect.No = Val(sAry(0))
					Sect.TypeNo = Val(sAry(1))
					Sect.P1 = Val(sAry(2))
					Sect.P2 = Val(sAry(3))
					Sect.P3 = Val(sAry(4))
					Sect.P4 = Val(sAry(5))
					Sect.Phi = Val(sAry(6))
					Sect.E = Val(sAry(7))
					Sect.G = Val(sAry(8))
					' The wood section name is read only when the line has more than nine fields,
					' and the grade name only when it has more than ten.
					If sAry.Count > 9 Then
						Sect.WoodSectName = sAry(9)
						If sAry.Count > 10 Then Sect.WoodGradeName = sAry(10)
					End If
					SafranInput.Sect.Add(Sect)
				Loop

			End If

		Loop Until EOF(FileNo) = True
		Catch ex As Exception
			' An empty file, a block cut off by the end of the file or a line with too few fields.
			Return -1
		Finally
			' Runs on both the success path and the error path, so the file number is released
			' either way.
			FileClose(FileNo)
		End Try

		Return 0
	End Function

	Private Function StrInput(FileNo As Integer) As String
		Dim sRead As String = ""

		' FileSystem.Input reads one comma-delimited field rather than a whole line.
		FileSystem.Input(FileNo, sRead)
		Return sRead
	End Function

	Private Function LineInput(FileNo As Integer) As String
		' FileSystem.LineInput throws when reading past the end of the file. The parser relies on
		' this to fail when a marker or block is cut off.
		Return FileSystem.LineInput(FileNo)
	End Function
	'出典:以下の記事を参考に改造-------------------------

	Private Sub SetEvent(CtrlColl As Control.ControlCollection)
		'-------------------------------------------------------------------------------
		'機能:フォーム-パネル-コントロール全てにイベントを追加する
		'引数:CtrlColl : コントロール階層
		'戻値:
		'機能説明:
		'備考:-
		'-------------------------------------------------------------------------------
		Dim c As Control
		' Controls inside a container, such as Panel1, are visited through its own collection.
		For Each c In CtrlColl
			' Text boxes get both focus and text handlers. Radio buttons and check boxes share one
			' handler. Any other control with children is searched recursively.
			If TypeOf c Is TextBox Then
				With CType(c, TextBox)

					AddHandler .Enter, AddressOf CtrlEnterEvent
					AddHandler .TextChanged, AddressOf CtrlTextChangedEvent

				End With
			ElseIf TypeOf c Is RadioButton Then
				With CType(c, RadioButton)
					AddHandler .CheckedChanged, AddressOf CtrlCheckedChanged
				End With

			ElseIf TypeOf c Is CheckBox Then
				With CType(c, CheckBox)
					AddHandler .CheckedChanged, AddressOf CtrlCheckedChanged
				End With

			ElseIf c.HasChildren Then
				Me.SetEvent(c.Controls)
			End If
		Next
	End Sub

	Private Sub CtrlEnterEvent(sender As Object, e As EventArgs)
		'-------------------------------------------------------------------------------
		'機能:コントロールにフォーカスが来た時,内容を全選択する.
		'引数:sender : イベント発生元のオブジェクト
		'戻値:
		'機能説明:
		'備考:-
		'-------------------------------------------------------------------------------
		If TypeOf sender Is TextBox Then
			' On focus, the whole contents are selected, so typing replaces the old value.
			CType(sender, TextBox).SelectAll() '全て選択						
		End If
	End Sub

	Private Sub CtrlTextChangedEvent(sender As Object, e As EventArgs)
		'-------------------------------------------------------------------------------
		'機能:テキストボックスの内容が変更された際に編集されたことをフラグにてシステムに伝える
		'引数:sender : イベント発生元のオブジェクト
		'戻値:
		'機能説明:
		'備考:-
		'-------------------------------------------------------------------------------
		If frmLoadingFlag Then Return

		' Any edit after loading marks the data as changed.
		If TypeOf sender Is TextBox Then
			'データ変更
			ModelDataChangeFlag = True
		End If
	End Sub
	Private Sub CtrlCheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
		'-------------------------------------------------------------------------------
		'機能:ラジオボタン,チェックボックスの内容が変更された際に編集されたことをフラグにてシステムに伝える
		'引数:sender : イベント発生元のオブジェクト
		'戻値:
		'機能説明:
		'備考:-
		'-------------------------------------------------------------------------------
		If frmLoadingFlag Then Return

		' Both control kinds route here, so either one marks the data as changed.
		If TypeOf sender Is RadioButton OrElse TypeOf sender Is CheckBox Then
			'データ変更
			ModelDataChangeFlag = True
		End If
	End Sub
	'出典:以下の記事を参考に改造-------------------------
	Private Sub frmEnterNext_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
		'備考:-------------------------------------------------------------------------------
		If e.KeyCode = Keys.Enter AndAlso Not e.Control Then
			' Enter moves to the next tab stop and Shift+Enter to the previous one, descending
			' into containers and wrapping at the ends. Ctrl+Enter is left alone.
			Me.SelectNextControl(Me.ActiveControl, Not e.Shift, True, True, True)
		End If
	End Sub

	Private Sub frmEnterNext_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
		'備考:-------------------------------------------------------------------------------
		If (e.KeyChar = ControlChars.Cr) Then
			' Marks the carriage-return key press as handled, so it is not passed on to the
			' focused control after focus has moved.
			e.Handled = True
		End If
	End Sub

	Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles Panel1.Paint

	End Sub
End Class
