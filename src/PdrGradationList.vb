' Defines one gradation stop, made of a 0-255 distance from the start point and an ARGB color, and
' a typed list of stops built on CollectionBase. The list passes every add, insert, set and remove
' through OnValidate, which accepts only PdrGradationData or its subclasses. Cloning the list
' clones each stop, so the copy can be edited without touching the original.
Option Strict On
Option Explicit On 
''' <summary>グラデーションのデータ</summary>
Public Class PdrGradationData : Implements ICloneable
    ''' <summary>開始点からの距離(0～255)</summary>
    Private _positionRatio As Byte = 1
    ''' <summary>色(argb)</summary>
    Private _color As Integer = &HFF000000

#Region "プロパティ [PositionRatio]"
    ''' <summary>開始点からの距離(0～255)のプロパティ</summary>
    Public Property PositionRatio() As Byte
        Get
            Return _positionRatio
        End Get
        Set(ByVal Value As Byte)
            _positionRatio = Value
        End Set
    End Property
#End Region

#Region "プロパティ [Color]"
    ''' <summary>色(argb)のプロパティ</summary>
    Public Property Color() As Integer
        Get
            Return _color
        End Get
        Set(ByVal Value As Integer)
            _color = Value
        End Set
    End Property
#End Region

#Region "Clone"
    Public Function Clone() As PdrGradationData
        Return CType(Me.MemberwiseClone, PdrGradationData)
    End Function
    Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
        Return Me.Clone()
    End Function
#End Region

End Class
''' <summary>グラデーションのリストクラス</summary>
Public Class PdrGradationList : Inherits CollectionBase : Implements ICloneable
#Region "プロパティ(Item)"
    Default Public Property Item(ByVal index As Integer) As PdrGradationData
        Get
            Return CType(Me.List.Item(index), PdrGradationData)
        End Get
        Set(ByVal Value As PdrGradationData)
            Me.List.Item(index) = Value
        End Set
    End Property
#End Region

#Region "Add,IndexOf,Insert,Remove,Contains"
    Public Function Add(ByVal value As PdrGradationData) As Integer
        Return Me.List.Add(value)
    End Function
    Function IndexOf(ByVal value As PdrGradationData) As Integer
        Return Me.List.IndexOf(value)
    End Function
    Public Sub Insert(ByVal index As Integer, ByVal value As PdrGradationData)
        Me.List.Insert(index, value)
    End Sub
    Public Sub Remove(ByVal value As PdrGradationData)
        Me.List.Remove(value)
    End Sub
    Function Contains(ByVal value As PdrGradationData) As Boolean
        Return Me.List.Contains(value)
    End Function
#End Region

#Region "OnInsertなどのイベントハンドラ(必要な場合のみ)"
    ''' <summary>
    ''' These empty overrides add no behavior beyond the base hooks, so OnValidate is the only check
    ''' applied to entries.
    ''' </summary>
    Protected Overrides Sub OnInsert(ByVal index As Integer, ByVal value As Object)
    End Sub
    Protected Overrides Sub OnRemove(ByVal index As Integer, ByVal value As Object)
    End Sub
    Protected Overrides Sub OnSet(ByVal index As Integer, ByVal oldValue As Object, ByVal newValue As Object)
    End Sub
    Protected Overrides Sub OnValidate(ByVal value As Object)
        ' IsAssignableFrom also admits subclasses; a Nothing value fails earlier, at
        ' value.GetType, with a NullReferenceException.
        If Not GetType(PdrGradationData).IsAssignableFrom(value.GetType) Then
            Throw New ArgumentException("value must be of type pdrGradationData.", "value")
        End If
    End Sub
#End Region

    Public Function Clone() As PdrGradationList
        ' Builds a new list and adds a clone of each stop in order, so no stop is shared between
        ' the original and the copy; the function name Clone serves as the return variable.
        Clone = New PdrGradationList
        For i As Integer = 0 To Count - 1
            Clone.Add(Me(i).Clone)
        Next
    End Function
    Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
        Return Me.Clone()
    End Function

End Class
