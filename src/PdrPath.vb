' Holds one vector path shape and reads and writes it in a comma-separated row format. The format
' is a header row of line, fill, gradation and grouping attributes, then an optional block of
' gradation stops, then one row per anchor. Load reads rows from a string array starting at a
' ByRef cursor and leaves the cursor after the last row it read, so a caller can parse consecutive
' paths from one array. Save writes the same rows in the version 3 layout. _numAnc is kept as the
' last anchor index and _numGrad as the gradation count, and Clone copies both lists deeply.
Imports System.Drawing

Public Class PdrPath
    Implements ICloneable '開発用

    '内部変数
    Dim _numAnc As Integer 'アンカーの数
    Dim _flgClosePath As Boolean 'パスを閉じる？
    Dim _lineWidth As Integer '線の幅
    Dim _lineMode As Byte '線のモード
    Dim _lineColor As Integer '線の色
    Dim _fillMode As Byte '塗りのモード
    Dim _fillColor As Integer '塗り色

    'シェイプタイプ：シェイプ/グラデーション塗りの中心座標
    Dim _gradCenterX As Integer 'グラデーション中心座標（Twips)
    Dim _gradCenterY As Integer 'グラデーション中心座標（Twips)
    Dim _gradAngle As Integer 'グラデーション角度（Radians)
    Dim _gradRatioX As Single 'グラデーション比（X方向）
    Dim _gradRatioY As Single 'グラデーション比（Y方向）
    Dim _gradColor As Integer 'グラデーション色

    '構造体シェイプ：グループ化/コンパウンド化
    Dim _flgGrouped As Boolean 'グループ化されているかどうか
    Dim _groupID As Integer 'グループID
    Dim _flgCompounded As Boolean 'コンパウンドパスに含まれているか
    Dim _compoID As Integer 'コンパウンドパスID

    'グラデーション
    Dim _numGrad As Integer 'グラデーション点の数
    ''' <summary>
    ''' Load reads _numAnc + 1 anchor rows, and the anchor edit methods set _numAnc to anchors.Count
    ''' - 1, so it holds the last index rather than the count.
    ''' </summary>
    Dim anchors As PdrAnchorList
    ''' <summary>
    ''' Each entry is a position ratio and colour pair, which Save writes after the header and
    ''' before the anchors.
    ''' </summary>
    Dim gradations As PdrGradationList

    '--------------------------------------------------------


    'プロパティ
    Public Property NumAnc() As Integer
        Get
            Return _numAnc
        End Get
        Set(ByVal Value As Integer)
            _numAnc = Value
        End Set
    End Property

    Public Property FlgClosePath() As Boolean
        Get
            Return _flgClosePath
        End Get
        Set(ByVal Value As Boolean)
            _flgClosePath = Value
        End Set
    End Property

    Public Property LineWidth() As Integer
        Get
            Return _lineWidth
        End Get
        Set(ByVal Value As Integer)
            _lineWidth = Value
        End Set
    End Property

    Public Property LineMode() As Byte
        Get
            Return _lineMode
        End Get
        Set(ByVal Value As Byte)
            _lineMode = Value
        End Set
    End Property

    Public Property LineColor() As Integer
        Get
            Return _lineColor
        End Get
        Set(ByVal Value As Integer)
            _lineColor = Value
        End Set
    End Property

    Public Property FillMode() As Byte
        Get
            Return _fillMode
        End Get
        Set(ByVal Value As Byte)
            _fillMode = Value
        End Set
    End Property

    Public Property FillColor() As Integer
        Get
            Return _fillColor
        End Get
        Set(ByVal Value As Integer)
            _fillColor = Value
        End Set
    End Property

    Public Property GradCenterX() As Integer
        Get
            Return _gradCenterX
        End Get
        Set(ByVal Value As Integer)
            _gradCenterX = Value
        End Set
    End Property

    Public Property GradCenterY() As Integer
        Get
            Return _gradCenterY
        End Get
        Set(ByVal Value As Integer)
            _gradCenterY = Value
        End Set
    End Property

    Public Property GradAngle() As Integer
        Get
            Return _gradAngle
        End Get
        Set(ByVal Value As Integer)
            _gradAngle = Value
        End Set
    End Property

    Public Property GradRatioX() As Single
        Get
            Return _gradRatioX
        End Get
        Set(ByVal Value As Single)
            _gradRatioX = Value
        End Set
    End Property

    Public Property GradRatioY() As Single
        Get
            Return _gradRatioY
        End Get
        Set(ByVal Value As Single)
            _gradRatioY = Value
        End Set
    End Property

    Public Property GradColor() As Integer
        Get
            Return _gradColor
        End Get
        Set(ByVal Value As Integer)
            _gradColor = Value
        End Set
    End Property

    Public Property FlgGrouped() As Boolean
        Get
            Return _flgGrouped
        End Get
        Set(ByVal Value As Boolean)
            _flgGrouped = Value
        End Set
    End Property

    Public Property GroupID() As Integer
        Get
            Return _groupID
        End Get
        Set(ByVal Value As Integer)
            _groupID = Value
        End Set
    End Property

    Public Property FlgCompounded() As Boolean
        Get
            Return _flgCompounded
        End Get
        Set(ByVal Value As Boolean)
            _flgCompounded = Value
        End Set
    End Property

    Public Property CompoID() As Integer
        Get
            Return _compoID
        End Get
        Set(ByVal Value As Integer)
            _compoID = Value
        End Set
    End Property

    Public Property NumGrad() As Integer
        Get
            Return _numGrad
        End Get
        Set(ByVal Value As Integer)
            _numGrad = Value
        End Set
    End Property

    '------------------------------------------------------------------------------

    'コンストラクタ
    Public Sub New()
        anchors = New PdrAnchorList
        gradations = New PdrGradationList
    End Sub

    ''' <summary>
    ''' With no version argument, the rows are parsed with the version 3 layout.
    ''' </summary>
    Public Sub New(ByVal pdr() As String, ByRef line As Integer)
        anchors = New PdrAnchorList
        gradations = New PdrGradationList
        Call Load(pdr, line, 3)
    End Sub

    Public Sub New(ByVal pdr() As String, ByRef line As Integer, ByVal ver As Integer)

        anchors = New PdrAnchorList
        gradations = New PdrGradationList
        Call Load(pdr, line, ver)
    End Sub

    'boolean->〇文字への変換
    Private Function BoolToPdrBool(ByVal bool As Boolean) As String

        ' These literal markers are what the file stores for boolean fields.
        Const TRUE_TXT As String = "#TRUE#"
        Const FALSE_TXT As String = "#FALSE#"

        If bool = True Then
            Return TRUE_TXT
        Else
            Return FALSE_TXT
        End If
    End Function

    '〇文字->booleanへの変換
    Private Function PdrBoolToBool(ByVal bool As String) As Boolean

        Const TRUE_TXT As String = "#TRUE#"

        ' Only the exact text "#TRUE#" gives True, so "#FALSE#", an empty field or different
        ' letter case all read as False.
        If bool = TRUE_TXT Then
            Return True
        Else
            Return False
        End If
    End Function

    'Pdrファイルよりのロード
    Public Sub Load(ByVal pdr() As String, ByRef line As Integer, ByVal ver As Integer)

        Dim i As Integer
        Dim c As Array
        Dim row As String

        'シェイプ構造部分のロード
        row = pdr(line)
        ' Fields are split on plain commas with no quoting, and the String values go to Integer,
        ' Byte and Single fields by implicit conversion, so a non-numeric field throws
        ' InvalidCastException and a short row throws IndexOutOfRangeException.
        c = row.Split(CChar(","))

        _numAnc = c(0)
        _flgClosePath = PdrBoolToBool(c(1))
        _lineWidth = c(2)
        _lineMode = c(3)
        _lineColor = c(4)
        _fillMode = CInt(c(5))
        _fillColor = c(6)

        'バージョンによる場合わけ
        If ver = 3 Then
            ' A version 3 header has 17 fields (0 to 16) and stores separate X and Y gradation
            ' ratios.
            _gradCenterX = c(7)
            _gradCenterY = c(8)
            _gradAngle = c(9)
            _gradRatioX = c(10)
            _gradRatioY = c(11)
            _gradColor = c(12)
            _flgGrouped = PdrBoolToBool(c(13))
            _groupID = c(14)
            _flgCompounded = PdrBoolToBool(c(15))
            _compoID = c(16)

        ElseIf ver = 2 Then
            ' A version 2 header has one shared ratio in field 10, so every later field sits one
            ' position lower than in version 3, for 16 fields in all.
            _gradCenterX = c(7)
            _gradCenterY = c(8)
            _gradAngle = c(9)
            _gradRatioX = c(10)
            _gradRatioY = c(10) 'XY同一
            _gradColor = c(11)
            _flgGrouped = PdrBoolToBool(c(12))
            _groupID = c(13)
            _flgCompounded = PdrBoolToBool(c(14))
            _compoID = c(15)

        Else
            ' Any other version has 14 fields and no compound data, so _flgCompounded and _compoID
            ' keep their existing values, which are False and 0 on a new instance.
            _gradCenterX = c(7)
            _gradCenterY = c(8)
            _gradAngle = c(9)
            _gradRatioX = c(10)
            _gradRatioY = c(10) 'XY同一
            _gradColor = c(11)
            _flgGrouped = PdrBoolToBool(c(12))
            _groupID = c(13)

        End If

        ' Moves the cursor past the header row.
        line += 1

        'グラデーション部分のロード
        gradations = New PdrGradationList

        ' Only version 3 has a gradation block: one row with the stop count, then that many
        ' "ratio,color" rows. For other versions the list stays empty and _numGrad keeps its old
        ' value.
        If ver = 3 Then
            _numGrad = pdr(line)
            line += 1

            ' A count of zero or less reads no stop rows, and the cursor has already moved past
            ' the count row.
            If _numGrad > 0 Then
                For i = 0 To _numGrad - 1
                    row = pdr(line)
                    c = row.Split(CChar(","))
                    line += 1
                    gradations.Add(New PdrGradationData)
                    gradations(i).PositionRatio = c(0)
                    gradations(i).Color = c(1)
                Next
            End If
        End If

        'アンカー部分のロード
        anchors = New PdrAnchorList

        ' The loop runs from 0 to _numAnc inclusive, so _numAnc = 3 reads four rows, each split
        ' into the flag, x and y given to the PdrAnchor constructor.
        For i = 0 To _numAnc
            row = pdr(line)
            c = row.Split(CChar(","))
            line += 1
            anchors.Add(New PdrAnchor(c(0), c(1), c(2)))
        Next
    End Sub

    '保存のためのストリーム作成
    Public Function Save() As String()

        ' The array starts with three slots and grows with Array.Resize. For example, 2 stops and
        ' 4 anchors give the header at 0, the count at 1, stops at 2 and 3, and anchors at 4 to 7,
        ' for 8 rows in all.
        Dim sArr(2) As String 'シェイプ構造/グラデーション/アンカー
        Dim str(16) As String 'ストリーム
        Dim i, j As Integer

        'シェイプ構造ストリーム
        str(0) = _numAnc
        str(1) = BoolToPdrBool(_flgClosePath)
        str(2) = _lineWidth
        str(3) = _lineMode
        str(4) = _lineColor
        str(5) = _fillMode
        str(6) = _fillColor
        str(7) = _gradCenterX
        str(8) = _gradCenterY
        str(9) = _gradAngle
        str(10) = _gradRatioX.ToString
        str(11) = _gradRatioY.ToString
        str(12) = _gradColor
        str(13) = BoolToPdrBool(_flgGrouped)
        str(14) = _groupID
        str(15) = BoolToPdrBool(_flgCompounded)
        str(16) = _compoID
        ' The fields follow the version 3 header order, so the output reads back with Load using
        ' ver = 3.
        sArr(j) = Join(str, ",")
        j += 1

        'グラデーションストリーム
        sArr(j) = gradations.Count
        j += 1
        ' A nonzero count converts to True, so the stop rows are written only when stops exist.
        If gradations.Count Then
            Array.Resize(str, 2)
            Array.Resize(sArr, j + gradations.Count)

            For i = 0 To gradations.Count - 1
                str(0) = gradations(i).PositionRatio
                str(1) = gradations(i).Color
                sArr(j) = Join(str, ",")
                j += 1
            Next
        End If

        'アンカーストリーム
        Array.Resize(str, 3)
        ' With no stops this shrinks the array from three slots to two plus the anchor count.
        Array.Resize(sArr, j + anchors.Count)

        ' The loop is bounded by _numAnc but indexes the list, so it relies on _numAnc being
        ' anchors.Count - 1, which Load and the anchor edit methods keep.
        For i = 0 To _numAnc
            str(0) = anchors(i).FlgAnchor
            str(1) = anchors(i).X
            str(2) = anchors(i).Y

            sArr(j) = Join(str, ",")
            j += 1
        Next

        Return sArr
    End Function

    'パスのクローンを作ります
    Public Function Clone() As PdrPath
        Dim newShape As PdrPath

        ' MemberwiseClone copies every value field, but the copy would still share the two list
        ' objects. They are therefore replaced with new lists of cloned items, so edits to the
        ' copy leave the original unchanged.
        newShape = CType(Me.MemberwiseClone(), PdrPath)
        'アンカー/グラデーションのメンバーをコピー
        newShape.gradations = New PdrGradationList

        If gradations.Count > 0 Then
            For i As Integer = 0 To gradations.Count - 1
                newShape.gradations.Add(gradations(i).Clone)
            Next
        End If

        newShape.anchors = New PdrAnchorList
        For i As Integer = 0 To anchors.Count - 1
            newShape.anchors.Add(anchors(i).Clone)
        Next

        Clone = newShape
    End Function

    ''' <summary>
    ''' The ICloneable method returns Object and passes the call to the typed Clone.
    ''' </summary>
    Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
        Return Me.Clone
    End Function

    'アンカー座標を設定します
    Public Function SetAnchor(ByVal index As Integer, ByVal flgAnchor As Integer, ByVal x As Integer, ByVal y As Integer) As Integer

        ' An index at or past the count returns 0 and changes nothing. Otherwise the stored anchor
        ' is updated in place and the method returns 1.
        If index >= anchors.Count Then
            Return 0
        Else
            anchors(index).FlgAnchor = flgAnchor
            anchors(index).X = x
            anchors(index).Y = y
        End If
        Return 1
    End Function

    'アンカー座標を設定します
    Public Function SetAnchor(ByVal index As Integer, ByVal newAnchor As PdrAnchor) As Integer

        If index >= anchors.Count Then
            Return 0
        Else
            ' A clone is stored, so later changes to the caller's anchor do not reach this path.
            anchors(index) = newAnchor.Clone
        End If

        Return 1
    End Function

    'アンカー座標を返します
    Public Function GetAnchor(ByVal index As Integer) As PdrAnchor

        If index >= anchors.Count Then
            Return Nothing
        End If

        ' Returns the stored object itself, so changes made through it change the path.
        Return anchors(index)
    End Function

    'アンカーを追加します
    Public Sub AddAnchor(ByVal anchor As PdrAnchor)
        'アンカーの追加
        anchors.Add(anchor.Clone)
        ' Keeps _numAnc as the last index, for example 5 anchors give 4, which Save and Load both
        ' expect.
        _numAnc = anchors.Count - 1
    End Sub

    'アンカーを挿入します
    Public Function InsertAnchor(ByVal index As Integer, ByVal anchor As PdrAnchor) As Integer

        ' An index equal to the count is accepted and inserts at the end.
        If index > anchors.Count Then
            Return 0
        End If

        'アンカーの挿入
        anchors.Insert(index, anchor.Clone)
        _numAnc = anchors.Count - 1

        Return 1
    End Function

    'アンカーを指定インデックス位置から削除します
    Public Function RemoveAnchor(ByVal index As Integer) As Integer

        If index >= anchors.Count Then
            Return 0
        End If

        'アンカーの削除
        anchors.RemoveAt(index)
        ' Removing the only anchor sets _numAnc to -1. Save then writes no anchor rows, and Load
        ' reads none back.
        _numAnc = anchors.Count - 1

        Return 1
    End Function

    'アンカーの数を返します
    Public Function GetAnchorCount() As Integer

        Return anchors.Count
    End Function

    'グラデーション数を返します
    Public Function GetGradationCount() As Integer

        Return gradations.Count
    End Function

    'グラデーションを返します
    Public Function GetGradation(ByVal index As Integer) As PdrGradationData

        ' There is no index check here, and the stored object is returned directly rather than a
        ' copy.
        Return gradations(index)
    End Function

    'グラデーションをセットします
    Public Function SetGradation(ByVal index As Integer, ByVal gradation As PdrGradationData) As Integer

        If index >= gradations.Count Then
            Return 0
        End If

        gradations(index) = gradation.Clone

        Return 1
    End Function

    'グラデーションを末尾に追加します
    Public Function AddGradation(ByVal index As Integer, ByVal gradation As PdrGradationData) As Integer

        ' The index is only checked against the count, and the clone is always appended at the
        ' end.
        If index > gradations.Count Then
            Return 0
        End If

        gradations.Add(gradation.Clone)
        ' Unlike _numAnc, _numGrad holds the count itself, not the last index.
        _numGrad = gradations.Count

        Return 1
    End Function

    'グラデーションを挿入します
    Public Function InsertGradation(ByVal index As Integer, ByVal gradation As PdrGradationData) As Integer

        If index > gradations.Count Then
            Return 0
        End If

        gradations.Insert(index, gradation.Clone)
        ' The inserted clone shifts later stops up by one place.
        _numGrad = gradations.Count

        Return 1
    End Function

    'グラデーションを削除します
    Public Function RemoveGradation(ByVal index As Integer) As Integer

        If index >= gradations.Count Then
            Return 0
        End If

        gradations.RemoveAt(index)
        _numGrad = gradations.Count

        Return 1
    End Function

    'グラデーションをクリアします
    Public Sub DeleteGradatons()

        'グラデーションの削除
        gradations = New PdrGradationList
    End Sub

    'アンカー座標から矩形を取り出します
    Public Function GetBounds() As Rectangle

        Dim i As Integer
        Dim minX As Integer
        Dim maxX As Integer
        Dim minY As Integer
        Dim maxY As Integer

        ' The bounds start from the first anchor, so no sentinel values are needed, and the path
        ' must hold at least one anchor. For anchors (10,5), (2,8) and (7,1), the minimum is (2,1)
        ' and the maximum is (10,8), which gives Rectangle(2, 1, 8, 7).
        minX = anchors(0).X
        minY = anchors(0).Y
        maxX = minX
        maxY = minY

        For i = 1 To anchors.Count - 1
            minX = Math.Min(minX, anchors(i).X)
            maxX = Math.Max(maxX, anchors(i).X)
            minY = Math.Min(minY, anchors(i).Y)
            maxY = Math.Max(maxY, anchors(i).Y)
        Next

        ' Width and height are the spans between the extremes, so a single anchor gives a
        ' zero-size rectangle.
        Return New Rectangle(minX, minY, maxX - minX, maxY - minY)
    End Function

End Class
