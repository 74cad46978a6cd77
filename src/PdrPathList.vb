''' <summary>
''' Typed list of paths. OnValidate rejects anything that is not a PdrPath on insert and set.
''' </summary>
Public Class PdrPathList
    Inherits CollectionBase
    Implements ICloneable

    ''' <summary>
    ''' Reads and writes go through List, so each set runs OnValidate and OnSet first; an index
    ''' outside 0 to Count - 1 throws ArgumentOutOfRangeException.
    ''' </summary>
    Public Default Property Item(ByVal index As Integer) As PdrPath
        Get
            Return CType(Me.List(index), PdrPath)
        End Get
        Set(ByVal Value As PdrPath)
            Me.List(index) = Value
        End Set
    End Property

    Public Function Add(ByVal value As PdrPath) As Integer
        ' Returns the index the path was stored at, which is the old Count, e.g. 3 when three
        ' paths were already held.
        Return Me.List.Add(value)
    End Function

    ''' <summary>
    ''' Gives -1 when no stored path matches.
    ''' </summary>
    Public Function IndexOf(ByVal value As PdrPath) As Integer
        Return Me.List.IndexOf(value)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal value As PdrPath)
        Me.List.Insert(index, value)
    End Sub

    Public Sub Remove(ByVal value As PdrPath)
        Me.List.Remove(value)
    End Sub

    Public Function Contains(ByVal value As PdrPath) As Boolean
        Return Me.List.Contains(value)
    End Function

    ''' <summary>
    ''' Left empty, so inserts go ahead once OnValidate passes.
    ''' </summary>
    Protected Overrides Sub OnInsert(ByVal index As Integer, ByVal value As Object)
        'Insert(挿入)を行う前に行う処理
    End Sub

    Protected Overrides Sub OnRemove(ByVal index As Integer, ByVal value As Object)
        'Remove(削除)を行う前に行う処理
    End Sub

    Protected Overrides Sub OnSet(ByVal index As Integer, ByVal oldValue As Object, ByVal newValue As Object)
        'Set(セット)を行う前に行う処理
    End Sub

    ''' <summary>
    ''' IsAssignableFrom accepts PdrPath and any type derived from it; anything else throws before
    ''' the list changes.
    ''' </summary>
    Protected Overrides Sub OnValidate(ByVal value As Object)
        'Insert(挿入)やSet(セット)の前に行う検証処理
        If Not GetType(PdrPath).IsAssignableFrom(value.GetType()) Then
            Throw New ArgumentException("value must be of type pdrShape.", "value")
        End If
    End Sub

    Public Function Clone() As PdrPathList

        ' The clone has a list of its own, holding clones of the paths.
        Clone = New PdrPathList
        ' With Count zero the loop never runs and an empty list is returned.
        For i As Integer = 0 To Count - 1
            Clone.Add(Me(i).Clone)
        Next
    End Function

    ''' <summary>
    ''' Lets untyped ICloneable callers get the same result as the typed Clone.
    ''' </summary>
    Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
        Return Me.Clone
    End Function

End Class
