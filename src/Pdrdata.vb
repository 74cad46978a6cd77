' Loads a text file of lines into PdrClass, parses a header and a list of paths of anchors from
' them, lets callers edit those paths, and writes them back out as lines. Load reads the raw lines
' first and then parses them. Save serializes the header and paths back into the same line buffer
' first and then writes it. Path and anchor setters store clones, so the caller's objects stay
' separate from the model. PdrDraw takes its own clone of a PdrClass and renders it once into a
' bitmap, treating coordinates and widths as twentieths of a pixel.
Imports System.IO.Path
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Drawing2D

''' <summary>
''' Strongly typed list of anchors built on CollectionBase; every add, insert or set passes through
''' OnValidate, so only PdrAnchor instances (or subclasses) can be stored.
''' </summary>
Public Class PdrAnchorList
    Inherits CollectionBase
    Implements ICloneable

    Default Property Item(ByVal index As Integer) As PdrAnchor
        Get
            Return CType(List.Item(index), PdrAnchor)
        End Get
        Set(ByVal Value As PdrAnchor)
            List.Item(index) = Value
        End Set
    End Property

    Function Add(ByVal value As PdrAnchor) As Integer
        Return List.Add(value)
    End Function

    Function IndexOf(ByVal value As PdrAnchor) As Integer
        Return List.IndexOf(value)
    End Function

    Sub Insert(ByVal index As Integer, ByVal value As PdrAnchor)
        List.Insert(index, value)
    End Sub

    Sub Remove(ByVal value As PdrAnchor)
        List.Remove(value)
    End Sub

    Function Contains(ByVal value As PdrAnchor) As Boolean
        Return List.Contains(value)
    End Function

    Protected Overrides Sub OnInsert(ByVal index As Integer, ByVal value As Object)
    End Sub

    Protected Overrides Sub OnRemove(ByVal index As Integer, ByVal value As Object)
    End Sub

    Protected Overrides Sub OnSet(ByVal index As Integer, ByVal oldValue As Object, ByVal newValue As Object)
    End Sub

    ''' <summary>
    ''' Runs before each add, insert and set; any other type is rejected with an ArgumentException
    ''' and the list is left unchanged.
    ''' </summary>
    Protected Overrides Sub OnValidate(ByVal value As Object)
        If Not (GetType(PdrAnchor).IsAssignableFrom(value.GetType)) Then
            Throw New ArgumentException("value must be of type pdrAnchor.", "value")
        End If
    End Sub

    ''' <summary>
    ''' Deep copy: each anchor is cloned, so editing the copy's anchors never changes this list.
    ''' </summary>
    Function Clone() As PdrAnchorList
        Clone = New PdrAnchorList
        For i As Integer = 0 To Count - 1
            Clone.Add(Me(i).Clone)
        Next
    End Function

    Private Function System_ICloneable_Clone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function
End Class

''' <summary>
''' In-memory model of one file: the raw lines, a parsed header and the parsed paths, whose count is
''' mirrored in header.NumPath by the path add, insert and remove methods.
''' </summary>
Public Class PdrClass
    Implements ICloneable

    ''' <summary>
    ''' Upper bound searched by GetUnusedGroupID and GetUnusedCompoID; IDs run 1 to MAXID, and 0
    ''' means none was free.
    ''' </summary>
    Public Const MAXID As Integer = 255

    ''' <summary>
    ''' Raw file lines. Load fills it before parsing; SetPdr rebuilds it before it is written.
    ''' </summary>
    Private pdrText() As String
    Private header As New PdrFileHeader
    Private paths As New PdrPathList

    Public Sub New()

    End Sub

    Public Sub New(ByVal fileName As String)
        Load(fileName)
    End Sub

    ''' <summary>
    ''' Order matters: GetPdr parses pdrText, so the lines must be read first.
    ''' </summary>
    Public Sub Load(ByVal fileName As String)
        PdrLoad(fileName)
        GetPdr()
    End Sub

    ''' <summary>
    ''' SetPdr must run first, or the stale lines from the last load would be written instead of the
    ''' edited model.
    ''' </summary>
    Public Sub Save(ByVal fileName)
        SetPdr()
        PdrSave(CStr(fileName))
    End Sub

    Private Sub PdrLoad(ByVal fileName As String)
        Dim tr As StreamReader
        Dim i As Integer = 0

        fileName = GetFullPath(fileName)
        tr = New StreamReader(fileName, System.Text.Encoding.Default)
        i = 0

        ' Reading stops at the first empty line; a ReadLine past the end returns Nothing, which VB
        ' also treats as equal to "", so end of file stops the loop too.
        Do
            i += 1
            ReDim Preserve pdrText(i - 1)
            pdrText(i - 1) = tr.ReadLine
        Loop Until pdrText(i - 1) = ""

        ' Drops the terminating empty line. For example, three text lines followed by a blank one
        ' leave i = 4 and an array of indexes 0 to 2.
        ReDim Preserve pdrText(i - 2)

        tr.Close()
    End Sub

    Private Sub GetPdr()
        Dim pos As Integer = 4
        Dim version As Integer
        Dim i As Integer

        header = New PdrFileHeader(pdrText)
        ' The fifth character of the version string is the format version, e.g. "PDR030" gives
        ' CInt("3") = 3, which is passed to each path parser.
        version = CInt(header.Version.Substring(4, 1))

        paths = New PdrPathList

        ' Each PdrPath is built from the shared line array, starting from pos, with exactly
        ' header.NumPath paths parsed.
        For i = 0 To header.NumPath - 1
            paths.Add(New PdrPath(pdrText, pos, version))
        Next
    End Sub

    Private Sub PdrSave(ByVal filename As String)
        Dim tw As StreamWriter
        Dim i As Integer

        filename = GetFullPath(filename)
        tw = New StreamWriter(filename, False, System.Text.Encoding.Default)

        For i = 0 To pdrText.Length - 1
            tw.WriteLine(pdrText(i))
        Next

        tw.Close()
    End Sub

    Private Sub SetPdr()
        Dim i As Integer
        Dim lptr As Integer
        Dim tmp() As String

        ' Output is always stamped with this version, whatever version was loaded.
        header.Version = "PDR030"

        ' Rebuilds pdrText from scratch: the header lines first, then each path's lines appended
        ' after them, with lptr tracking the next free slot.
        tmp = header.Save
        ReDim Preserve pdrText(tmp.Length - 1)

        tmp.CopyTo(pdrText, 0)
        lptr += tmp.Length

        ' The number of paths written follows header.NumPath, which AddPath, InsertPath and
        ' RemovePath keep equal to paths.Count.
        For i = 0 To header.NumPath - 1
            tmp = paths.Item(i).Save

            ReDim Preserve pdrText(lptr + tmp.Length - 1)

            tmp.CopyTo(pdrText, lptr)
            lptr += tmp.Length
        Next
    End Sub

    ''' <summary>
    ''' MemberwiseClone would share the array, header and path list, so each is replaced with its
    ''' own copy.
    ''' </summary>
    Function Clone() As PdrClass
        Clone = CType(Me.MemberwiseClone, PdrClass)
        If pdrText IsNot Nothing Then Clone.pdrText = CType(pdrText.Clone, String())
        Clone.header = header.Clone
        Clone.paths = New PdrPathList

        Dim i As Integer
        For i = 0 To paths.Count - 1
            Clone.paths.Add(paths(i).Clone)
        Next
    End Function

    Private Function System_ICloneable_Clone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function

    ''' <summary>
    ''' Returns a copy, so changes to it have no effect until they are passed back through
    ''' SetPdrFileHeader.
    ''' </summary>
    Function GetPdrFileHeader() As PdrFileHeader
        Return header.Clone()
    End Function

    ''' <summary>
    ''' Stores the given object itself, not a copy, and it becomes the header used by SetPdr on the
    ''' next save.
    ''' </summary>
    Sub SetPdrFileHeader(ByVal header As PdrFileHeader)
        Me.header = header
    End Sub

    Sub AddPath(ByVal shape As PdrPath)
        paths.Add(shape.Clone)
        header.NumPath = paths.Count
    End Sub

    ''' <summary>
    ''' Returns the stored path, not a clone, so changes to it alter this model directly. An index
    ''' at or past the end yields Nothing.
    ''' </summary>
    Function GetPath(ByVal index As Integer) As PdrPath
        If index >= paths.Count Then
            Return Nothing
        End If

        Return paths.Item(index)
    End Function

    ''' <summary>
    ''' Returns 0 without changing anything when index is past the end. An index equal to Count
    ''' appends. Returns 1 on success.
    ''' </summary>
    Function InsertPath(ByVal index As Integer, ByVal shape As PdrPath) As Integer
        If index > paths.Count Then Return 0
        paths.Insert(index, shape.Clone)
        header.NumPath = paths.Count
        Return 1
    End Function

    Sub RemovePath(ByVal index As Integer)
        paths.RemoveAt(index)
        header.NumPath = paths.Count
    End Sub

    ''' <summary>
    ''' Replaces in place; the count is unchanged, so header.NumPath needs no update.
    ''' </summary>
    Function SetPath(ByVal index As Integer, ByVal shape As PdrPath) As Integer
        If index >= paths.Count Then Return 0
        paths.Item(index) = shape.Clone
        Return 1
    End Function

    ''' <summary>
    ''' The anchor is cloned before it is stored, so the caller's object stays independent.
    ''' </summary>
    Sub SetAnchor(ByVal indexPath As Integer, ByVal indexAnchor As Integer, ByVal anchor As PdrAnchor)
        paths.Item(indexPath).SetAnchor(indexAnchor, anchor.Clone)
    End Sub

    Function SetAnchor(ByVal indexPath As Integer, ByVal indexAnchor As Integer, ByVal flg As Byte, ByVal x As Integer, ByVal y As Integer) As Integer
        Return paths.Item(indexPath).SetAnchor(indexAnchor, flg, x, y)
    End Function

    Function GetAnchor(ByVal indexPath As Integer, ByVal indexAnchor As Integer) As PdrAnchor
        Return paths.Item(indexPath).GetAnchor(indexAnchor)
    End Function

    Sub AddAnchor(ByVal indexPath As Integer, ByVal anchor As PdrAnchor)
        paths.Item(indexPath).AddAnchor(anchor.Clone)
    End Sub

    Function InsertAnchor(ByVal indexPath As Integer, ByVal indexAnchor As Integer, ByVal anchor As PdrAnchor) As Integer
        Return paths.Item(indexPath).InsertAnchor(indexAnchor, anchor.Clone)
    End Function

    Function RemoveAnchor(ByVal indexPath As Integer, ByVal indexAnchor As Integer) As Integer
        Return paths.Item(indexPath).RemoveAnchor(indexAnchor)
    End Function

    Function GetPathCount() As Integer
        Return paths.Count
    End Function

    ''' <summary>
    ''' Maximum ID in use plus one; with no paths it returns 1, and with group IDs {1, 2, 4} it
    ''' returns 5.
    ''' </summary>
    Function GetNextHighestGroupID() As Integer
        Dim i As Integer
        Dim highestID As Integer = 0

        For i = 0 To paths.Count - 1
            If paths(i).GroupID > highestID Then highestID = paths(i).GroupID
        Next

        Return highestID + 1
    End Function

    Function GetNextHighestCompoID() As Integer
        Dim i As Integer
        Dim highestID As Integer = 0

        For i = 0 To paths.Count - 1
            If paths(i).CompoID > highestID Then highestID = paths(i).CompoID
        Next

        Return highestID + 1
    End Function

    Private Function CheckGroupID(ByVal id As Integer) As Boolean
        Dim i As Integer

        For i = 0 To paths.Count - 1
            If paths(i).GroupID = id Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Smallest ID from 1 to MAXID that no path uses, e.g. 3 for IDs {1, 2, 4}. Each candidate
    ''' rescans all paths.
    ''' </summary>
    Function GetUnusedGroupID() As Integer
        Dim i As Integer

        For i = 1 To MAXID
            If Not CheckGroupID(i) Then Return i
        Next

        Return 0
    End Function

    Private Function CheckCompoID(ByVal id As Integer) As Boolean
        Dim i As Integer

        For i = 0 To paths.Count - 1
            If paths(i).CompoID = id Then Return True
        Next

        Return False
    End Function

    Function GetUnusedCompoID() As Integer
        Dim i As Integer

        For i = 1 To MAXID
            If Not CheckCompoID(i) Then Return i
        Next

        Return 0
    End Function

    ''' <summary>
    ''' Unpacks an integer laid out with red in the low byte, then green, then blue, with alpha in
    ''' the top byte.
    ''' </summary>
    Public Shared Function RgbToColor(ByVal col As Integer) As System.Drawing.Color
        Dim wk As String
        Dim num As UInteger
        Dim a, r, g, b As Byte

        ' Converts the value to its hex text and back as an unsigned number, so negative inputs
        ' keep their top-bit alpha.
        wk = "&h" & col.ToString("x00000000")
        num = CUInt(wk)

        ' Example: &HFF0000FF gives a = 255, b = 0, g = 0 and r = 255, which is opaque red.
        a = CByte((num And &HFF000000UI) >> 24)
        b = CByte((num And &HFF0000UI) >> 16)
        g = CByte((num And &HFF00UI) >> 8)
        r = CByte(num And &HFFUI)

        Return Drawing.Color.FromArgb(a, r, g, b)
    End Function

    ''' <summary>
    ''' Inverse of RgbToColor: packs alpha, blue, green and red from the high byte down, so a round
    ''' trip returns the same integer.
    ''' </summary>
    Public Shared Function ColorToRgb(ByVal col As System.Drawing.Color) As Integer
        Return (CInt(col.A) << 24 Or CInt(col.B) << 16 Or CInt(col.G) << 8 Or col.R)
    End Function
End Class

''' <summary>
''' One point of a path. X and Y are in twentieths of a pixel, as divided by PdrDraw, plus a flag
''' byte.
''' </summary>
Public Class PdrAnchor
    Implements ICloneable

    Private _flgAnchor As Byte = 0
    Private _x As Integer = 0
    Private _y As Integer = 0

    Public Sub New()

    End Sub

    Public Sub New(ByVal flg As Byte, ByVal x As Integer, ByVal y As Integer)
        _flgAnchor = flg
        _x = x
        _y = y
    End Sub

    Public Property FlgAnchor() As Byte
        Get
            Return _flgAnchor
        End Get

        Set(ByVal Value As Byte)
            _flgAnchor = Value
        End Set
    End Property

    Public Property X() As Integer
        Get
            Return _x
        End Get

        Set(ByVal Value As Integer)
            _x = Value
        End Set
    End Property

    Public Property Y() As Integer
        Get
            Return _y
        End Get

        Set(ByVal Value As Integer)
            _y = Value
        End Set
    End Property

    Private Function System_ICloneable_Clone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function

    ''' <summary>
    ''' A shallow copy is enough because every field is a value type.
    ''' </summary>
    Function Clone() As PdrAnchor
        Return CType(Me.MemberwiseClone(), PdrAnchor)
    End Function
End Class

''' <summary>
''' Renders a PdrClass to a bitmap once, in the constructor; afterwards GetImage hands out copies of
''' the result.
''' </summary>
Public Class PdrDraw
    Private img As Image
    Private pdr As PdrClass
    Private g As Graphics
    Private pathCheck() As Boolean

    Public Sub New(ByVal pdr As PdrClass)
        ' Draws from its own clone, so later edits to the caller's model do not affect this image.
        ' The Graphics object is disposed straight after drawing.
        Me.pdr = pdr.Clone
        img = New Bitmap(pdr.GetPdrFileHeader.Width, pdr.GetPdrFileHeader.Height)
        g = Graphics.FromImage(img)
        g.SmoothingMode = SmoothingMode.AntiAlias
        DrawImage()
        g.Dispose()
    End Sub

    Function GetImage() As Image
        ' Returns a copy, so callers may dispose or draw on it without touching the stored image.
        GetImage = img.Clone
    End Function

    Private Sub DrawImage()
        Dim i As Integer
        Dim backBrush As Brush

        ' pathCheck marks the paths already added to a figure, so the later paths of a compound
        ' path are not drawn again on their own.
        ReDim Preserve pathCheck(pdr.GetPathCount - 1)
        For i = 0 To pdr.GetPathCount - 1
            pathCheck(i) = False
        Next

        ' The header's RGB background fills the whole canvas before any path is drawn.
        backBrush = New SolidBrush(Drawing.Color.FromArgb(pdr.GetPdrFileHeader.Color_R, pdr.GetPdrFileHeader.Color_G, pdr.GetPdrFileHeader.Color_B))

        g.FillRectangle(backBrush, 0, 0, pdr.GetPdrFileHeader.Width, pdr.GetPdrFileHeader.Height)
        backBrush.Dispose()

        For i = 0 To pdr.GetPathCount - 1
            DrawPath(i)
        Next
    End Sub

    ''' <summary>
    ''' Builds one GraphicsPath from the path at index plus the later unmarked paths that share its
    ''' CompoID, then fills and strokes it with the base path's settings.
    ''' </summary>
    Private Sub DrawPath(ByVal index)
        Dim basePath As PdrPath
        Dim gpath As Drawing2D.GraphicsPath
        Dim i, j As Integer
        Dim linePen As Pen
        Dim p1, p2 As PointF

        basePath = pdr.GetPath(index)
        gpath = New GraphicsPath

        For i = index To pdr.GetPathCount - 1
            Dim subPath As PdrPath = pdr.GetPath(i)
            ' Paths with another CompoID are skipped without ending the run.
            If (pathCheck(i)) Or (basePath.CompoID <> subPath.CompoID) Then Continue For

            gpath.StartFigure()
            For j = 0 To subPath.GetAnchorCount - 2
                ' Anchors are in twentieths, e.g. X = 200 lands at pixel 10. Consecutive anchors
                ' are joined by straight lines.
                p1.X = CSng(subPath.GetAnchor(j).X / 20.0)
                p1.Y = CSng(subPath.GetAnchor(j).Y / 20.0)
                p2.X = CSng(subPath.GetAnchor(j + 1).X / 20.0)
                p2.Y = CSng(subPath.GetAnchor(j + 1).Y / 20.0)
                gpath.AddLine(p1, p2)
            Next
            If subPath.FlgClosePath Then gpath.CloseFigure()
            pathCheck(i) = True
            ' A compound run ends after the first member that is not marked as compounded.
            If Not subPath.FlgCompounded Then Exit For
        Next

        ' Alternate (even-odd) fill lets the inner figures of a compound path leave holes.
        If basePath.FillMode = 1 Then
            Dim b As Brush = New SolidBrush(PdrClass.RgbToColor(basePath.FillColor))

            gpath.FillMode = FillMode.Alternate
            g.FillPath(b, gpath)
            b.Dispose()
        ElseIf basePath.FillMode = 2 Then
            Dim gradStart, gradEnd As PointF
            Dim lgb As Drawing2D.LinearGradientBrush

            ' Horizontal gradient centred on GradCenterX, spanning 16384 times GradRatioX
            ' twentieths each side. With a centre of 2000 and a ratio of 1 it runs from -719.2 to
            ' 919.2 pixels. It is then rotated by GradAngle and mirrored when tiled.
            gradStart.X = (basePath.GradCenterX - 16384 * basePath.GradRatioX) / 20
            gradStart.Y = CSng(basePath.GradCenterY / 20)
            gradEnd.X = (basePath.GradCenterX + 16384 * basePath.GradRatioX) / 20
            gradEnd.Y = CSng(basePath.GradCenterY / 20)
            lgb = New LinearGradientBrush(gradStart, gradEnd, PdrClass.RgbToColor(basePath.FillColor), PdrClass.RgbToColor(basePath.GradColor))
            lgb.RotateTransform(basePath.GradAngle)
            lgb.WrapMode = WrapMode.TileFlipX

            gpath.FillMode = FillMode.Alternate
            g.FillPath(lgb, gpath)
            lgb.Dispose()
        ElseIf basePath.FillMode = 3 Then
            Dim gradStart, gradEnd As PointF
            Dim lgb As Drawing2D.LinearGradientBrush

            ' This is a diagonal gradient from the start point, running 32768 * GradRatio
            ' twentieths along each axis.
            gradStart.X = (basePath.GradCenterX - 16384 * basePath.GradRatioX) / 20
            gradStart.Y = (basePath.GradCenterY - 16384 * basePath.GradRatioY) / 20
            gradEnd.X = gradStart.X + 32768 * basePath.GradRatioX / 20
            gradEnd.Y = gradStart.Y + 32768 * basePath.GradRatioY / 20
            lgb = New LinearGradientBrush(gradStart, gradEnd, PdrClass.RgbToColor(basePath.FillColor), PdrClass.RgbToColor(basePath.GradColor))
            ' Unlike mode 2, WrapMode stays at the brush default, so the gradient repeats without
            ' mirroring.
            lgb.RotateTransform(basePath.GradAngle)

            gpath.FillMode = FillMode.Alternate
            g.FillPath(lgb, gpath)
            lgb.Dispose()
        ElseIf basePath.FillMode = 4 Then
            Dim htgb As Drawing2D.HatchBrush

            ' Plaid hatch with FillColor as the foreground and GradColor as the background. Any
            ' fill mode other than 1 to 4 leaves the shape unfilled.
            htgb = New HatchBrush(HatchStyle.Plaid, PdrClass.RgbToColor(basePath.FillColor), PdrClass.RgbToColor(basePath.GradColor))

            gpath.FillMode = FillMode.Alternate
            g.FillPath(htgb, gpath)
            htgb.Dispose()
        End If

        ' Open paths are always stroked, even when LineMode is not 1. The pen width is in
        ' twentieths, and round joins and caps are used.
        If (basePath.LineMode = 1) Or (Not basePath.FlgClosePath) Then
            linePen = New Pen(PdrClass.RgbToColor(basePath.LineColor), CSng(basePath.LineWidth / 20))
            linePen.LineJoin = LineJoin.Round
            linePen.StartCap = LineCap.Round
            linePen.EndCap = LineCap.Round
            g.DrawPath(linePen, gpath)
            linePen.Dispose()
        End If
        gpath.Dispose()
    End Sub
End Class
