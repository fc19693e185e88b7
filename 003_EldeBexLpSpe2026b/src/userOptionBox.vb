' Shows a vertical list of radio buttons inside a user control and reports which one is chosen,
' much like a list box. AddItem creates each button below the previous one and grows the control
' to fit. Clear disposes the buttons and resets the parallel arrays of item data and per-item
' enabled flags. A single index records the selection; both the click handler and the ListIndex
' setter update it and raise ButtonClick. Each button is enabled only when the control and its
' item flag both allow it, kept in step by AddItem, ItemEnabled and the EnabledChanged handler.
Option Strict On
Option Explicit On

Friend Class userOptionBox

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'VBプロジェクトのユーザー コントロール デザイナーで必要です。
        InitializeComponent()

        'InitializeComponent() 呼び出しの後で初期化処理を追加します。
        mnListIndex = -1
        mnItemCount = 0
        ' Items are enabled until ItemEnabled says otherwise, as after Clear.
        For i As Integer = 0 To mnMAXITEMS
            mbItemEnabled(i) = True
        Next
        ' Starting at zero height keeps an empty box from taking space until AddItem sizes it from
        ' its last button.
        Height = 0
        If Err.Number <> 0 Then Err.Clear()
    End Sub

#End Region

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' クリア
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Sub Clear()
        ' Errors are swallowed so a reset always runs to the end, and the final Err.Clear leaves
        ' no error pending for the caller.
        On Error Resume Next

        Dim i As Integer
        For i = 0 To mnItemCount - 1
            If opt(i) IsNot Nothing Then
                opt(i).Dispose()
                opt(i) = Nothing
            End If
        Next

        mnItemCount = 0

        For i = 0 To mnMAXITEMS
            mnItemData(i) = 0
            mbItemEnabled(i) = True
        Next i
        mnListIndex = -1

        Height = 0

        If Err.Number <> 0 Then Err.Clear()
    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' メソッド : 項目追加
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Sub AddItem(ByVal sItem As String)
        On Error Resume Next

        ' Slots are filled in order, so the new button's index is the previous count.
        mnItemCount = mnItemCount + 1

        opt(mnItemCount - 1) = New System.Windows.Forms.RadioButton
        opt(mnItemCount - 1).Name = "opt_" + mnItemCount.ToString

        AddHandler opt(mnItemCount - 1).Click, New System.EventHandler(AddressOf Me.opt_Click)
        Controls.Add(opt(mnItemCount - 1))

        If mnItemCount > 1 Then
            ' Each later button sits 2 pixels below the one above, e.g. a button at top 2 with
            ' height 17 puts the next one at top 21.
            opt(mnItemCount - 1).SetBounds(0, CInt(opt(mnItemCount - 2).Top + opt(mnItemCount - 2).Height + 2L), 0, 0, System.Windows.Forms.BoundsSpecified.Location)
        Else
            opt(mnItemCount - 1).SetBounds(0, 2, 0, 0, System.Windows.Forms.BoundsSpecified.Location)
        End If

        opt(mnItemCount - 1).Enabled = (Enabled And mbItemEnabled(mnItemCount - 1))
        opt(mnItemCount - 1).AutoSize = True
        opt(mnItemCount - 1).Text = sItem
        opt(mnItemCount - 1).Visible = True
        opt(mnItemCount - 1).BringToFront()

        ' The control's height follows the last button's bottom edge, e.g. 21 + 17 = 38.
        Me.Height = opt(mnItemCount - 1).Top + opt(mnItemCount - 1).Height

        If Err.Number <> 0 Then Err.Clear()

    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' 宣言部
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Private Const mnMAXITEMS As Integer = 99
    Private mnListIndex As Integer
    Private mnItemCount As Integer
    Private mnItemData(mnMAXITEMS) As Integer
    Private mbItemEnabled(mnMAXITEMS) As Boolean

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' プロパティ : ItemData
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Default Public Property ItemData(ByVal nListIndex As Integer) As Long
        Get
            Return mnItemData(nListIndex)
        End Get
        Set(ByVal Value As Long)
            ' The property exposes Long but stores Integer, so CInt throws OverflowException for
            ' values outside the Integer range.
            mnItemData(nListIndex) = CInt(Value)
        End Set
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' プロパティ : ItemEnabled
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Property ItemEnabled(ByVal nListIndex As Integer) As Boolean
        Get
            Return mbItemEnabled(nListIndex)
        End Get
        Set(ByVal bValue As Boolean)
            mbItemEnabled(nListIndex) = bValue
            ' While the control itself is disabled only the flag changes, and EnabledChanged
            ' applies it once the control is enabled again.
            If Enabled Then opt(nListIndex).Enabled = bValue
        End Set
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' プロパティ : ItemText
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public ReadOnly Property ItemText(ByVal nListIndex As Integer) As String
        Get
            Return opt(nListIndex).Text
        End Get
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' 読み取り専用プロパティ : ListCount
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ReadOnly Property ListCount() As Integer
        Get
            ListCount = mnItemCount
        End Get
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' プロパティ : ListIndex
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Property ListIndex() As Integer
        Get
            ListIndex = mnListIndex
        End Get
        Set(ByVal Value As Integer)
            ' A negative value only stores the index: the buttons keep their checked state and no
            ' event fires. A non-negative value checks that button and raises ButtonClick even if
            ' it was already selected. It must be below ListCount, since only those slots hold a
            ' button.
            mnListIndex = Value
            If mnListIndex > -1 Then
                opt(Value).Checked = True
                RaiseEvent ButtonClick(Me, New System.EventArgs())
            End If
        End Set
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' イベント : ButtonClick
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Event ButtonClick As ButtonClickEventHandler

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '  optClick イベント
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private opt(mnMAXITEMS) As System.Windows.Forms.RadioButton

    Private Sub opt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim i As Integer
        For i = 0 To mnItemCount - 1
            ' The clicked button is matched by reference, and its position becomes the selection.
            If sender Is opt(i) Then
                mnListIndex = i
                RaiseEvent ButtonClick(Me, New System.EventArgs())
            End If
        Next
    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '  イベント：EnabledChanged
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub userOptionBox_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.EnabledChanged
        On Error Resume Next
        Dim j As Integer
        Dim bEnabledState As Boolean
        bEnabledState = Enabled
        ' Every button is recomputed from the new state, so enabling the control again restores
        ' only the items whose flag is still set.
        For j = 0 To mnItemCount - 1
            opt(j).Enabled = (bEnabledState And mbItemEnabled(j))
        Next
        Refresh()
        If Err.Number <> 0 Then Err.Clear()
    End Sub

    Private mbEnabledState As Boolean

    ''' <summary>
    ''' Signature of ButtonClick, whose sender is this control rather than the individual button.
    ''' </summary>
    Public Delegate Sub ButtonClickEventHandler(ByVal Sender As Object, ByVal e As System.EventArgs)
End Class
