' Holds the header of a pdr file: a version string, width and height in pixels, a red, green and
' blue value, option values, quality, background-image settings and a path count. Load fills the
' fields from the first four entries of a string array, and Save builds the same four-entry array
' back, so both must keep the same entry and field order. Entry 0 is the version, entries 1 and 2
' are comma-separated field lists, and entry 3 is the path count. Clone gives an independent copy
' because every field is a string or a value type.
Option Explicit On 
''' <summary>pdrファイルのヘッダークラス</summary>
Public Class PdrFileHeader : Implements ICloneable
    Private _version As String
    Private _width As Integer 'pix
    Private _height As Integer 'pix
    Private _color_r As Integer
    Private _color_g As Integer
    Private _color_b As Integer
    Private _flgOpt As Byte
    Private _optPoint As Integer
    Private _optLine As Integer
    Private _quality As Integer
    Private _flgBg As Byte
    Private _bgFilePath As String
    Private _bgPosX As Integer
    Private _bgPosY As Integer
    Private _bgSize As Single
    Private _bgTrans As Byte
    Private _numPath As Integer

    ''' <summary>コンストラクタ</summary>
    Public Sub New()
        ' Only the version gets a value here; every other field keeps its type's default (0 or
        ' Nothing) until it is set or loaded.
        _version = "PDR030"
    End Sub
    Sub New(ByVal pdr() As String)
        ' A missing entry or a non-numeric field makes Load throw, so this constructor fails
        ' instead of returning a partly filled header.
        Load(pdr)
    End Sub
#Region "プロパティ [version]"
    ''' <summary>プロパティ [version]</summary>
    Public Property Version() As String
        Get
            Return _version
        End Get
        Set(ByVal Value As String)
            _version = Value
        End Set
    End Property
#End Region
#Region "プロパティ [width]"
    ''' <summary>プロパティ [width]</summary>
    Public Property Width() As Integer
        Get
            Return _width
        End Get
        Set(ByVal Value As Integer)
            _width = Value
        End Set
    End Property
#End Region
#Region "プロパティ [height]"
    ''' <summary>プロパティ [height]</summary>
    Public Property Height() As Integer
        Get
            Return _height
        End Get
        Set(ByVal Value As Integer)
            _height = Value
        End Set
    End Property
#End Region
#Region "プロパティ [Color_R]"
    ''' <summary>プロパティ [Color_R]</summary>
    Public Property Color_R() As Integer
        Get
            Return _color_r
        End Get
        Set(ByVal Value As Integer)
            _color_r = Value
        End Set
    End Property
#End Region
#Region "プロパティ [Color_G]"
    ''' <summary>プロパティ [Color_G]</summary>
    Public Property Color_G() As Integer
        Get
            Return _color_g
        End Get
        Set(ByVal Value As Integer)
            _color_g = Value
        End Set
    End Property
#End Region
#Region "プロパティ [Color_B]"
    ''' <summary>プロパティ [Color_B]</summary>
    Public Property Color_B() As Integer
        Get
            Return _color_b
        End Get
        Set(ByVal Value As Integer)
            _color_b = Value
        End Set
    End Property
#End Region

#Region "プロパティ [FlgOpt]"
    ''' <summary>プロパティ [FlgOpt]</summary>
    Public Property FlgOpt() As Byte
        Get
            Return _flgOpt
        End Get
        Set(ByVal Value As Byte)
            _flgOpt = Value
        End Set
    End Property
#End Region
#Region "プロパティ [OptPoint]"
    ''' <summary>プロパティ [OptPoint]</summary>
    Public Property OptPoint() As Integer
        Get
            Return _optPoint
        End Get
        Set(ByVal Value As Integer)
            _optPoint = Value
        End Set
    End Property
#End Region
#Region "プロパティ [OptLine]"
    ''' <summary>プロパティ [OptLine]</summary>
    Public Property OptLine() As Integer
        Get
            Return _optLine
        End Get
        Set(ByVal Value As Integer)
            _optLine = Value
        End Set
    End Property
#End Region
#Region "プロパティ [Quality]"
    ''' <summary>プロパティ [Quality]</summary>
    Public Property Quality() As Integer
        Get
            Return _quality
        End Get
        Set(ByVal Value As Integer)
            _quality = Value
        End Set
    End Property
#End Region
#Region "プロパティ [FlgBg]"
    ''' <summary>プロパティ [FlgBg]</summary>
    Public Property FlgBg() As Byte
        Get
            Return _flgBg
        End Get
        Set(ByVal Value As Byte)
            _flgBg = Value
        End Set
    End Property
#End Region
#Region "プロパティ [BgFilePath]"
    ''' <summary>プロパティ [BgFilePath]</summary>
    Public Property BgFilePath() As String
        Get
            Return _bgFilePath
        End Get
        Set(ByVal Value As String)
            _bgFilePath = Value
        End Set
    End Property
#End Region
#Region "プロパティ [BgPosX]"
    ''' <summary>プロパティ [BgPosX]</summary>
    Public Property BgPosX() As Integer
        Get
            Return _bgPosX
        End Get
        Set(ByVal Value As Integer)
            _bgPosX = Value
        End Set
    End Property
#End Region
#Region "プロパティ [BgPosY]"
    ''' <summary>プロパティ [BgPosY]</summary>
    Public Property BgPosY() As Integer
        Get
            Return _bgPosY
        End Get
        Set(ByVal Value As Integer)
            _bgPosY = Value
        End Set
    End Property
#End Region

#Region "プロパティ [BgSize]"
    ''' <summary>プロパティ [BgSize]</summary>
    Public Property BgSize() As Single
        Get
            Return _bgSize
        End Get
        Set(ByVal Value As Single)
            _bgSize = Value
        End Set
    End Property
#End Region
#Region "プロパティ [BgTrans]"
    ''' <summary>プロパティ [BgTrans]</summary>
    Public Property BgTrans() As Byte
        Get
            Return _bgTrans
        End Get
        Set(ByVal Value As Byte)
            _bgTrans = Value
        End Set
    End Property
#End Region
#Region "プロパティ [NumPath]"
    ''' <summary>プロパティ [NumPath]</summary>
    Public Property NumPath() As Integer
        Get
            Return _numPath
        End Get
        Set(ByVal Value As Integer)
            _numPath = Value
        End Set
    End Property
#End Region

    ''' <summary>pdrデータ(文字列配列)からfileheaderに読み込む</summary>
    Sub Load(ByVal pdr() As String)
        ' Declared without a type, so under this file's options it is Object, and the tmp(n)
        ' lookups below are late-bound indexing into the String array that Split returns.
        Dim tmp


        ' Entry 1 needs at least nine comma-separated fields in the order width, height, red,
        ' green, blue, option flag, option point, option line, quality; extra fields are ignored,
        ' and a short or non-numeric list throws.
        tmp = pdr(1).Split(","c)
        _version = pdr(0)
        _width = CInt(tmp(0))
        _height = CInt(tmp(1))
        _color_r = CInt(tmp(2))
        _color_g = CInt(tmp(3))
        _color_b = CInt(tmp(4))
        ' Only the lowest bit of the flag is kept, so a stored 3 loads as 1 and a stored 2 loads
        ' as 0; a value above 255 already fails in CByte.
        _flgOpt = CByte(tmp(5)) And CByte(1)
        _optPoint = CInt(tmp(6))
        _optLine = CInt(tmp(7))
        _quality = CInt(tmp(8))

        ' Entry 2 holds six fields; the background path must contain no comma, since Split would
        ' push the position, size and transparency fields one place later.
        tmp = pdr(2).Split(","c)
        _flgBg = CByte(tmp(0))
        _bgFilePath = CStr(tmp(1))
        _bgPosX = CInt(tmp(2))
        _bgPosY = CInt(tmp(3))
        ' CSng here and CStr in Save use the current culture's number format, so a file should be
        ' read under the culture it was written in; a decimal comma would also split the size into
        ' two fields.
        _bgSize = CSng(tmp(4))
        _bgTrans = CByte(tmp(5))



        _numPath = CInt(pdr(3))
    End Sub
    ''' <summary>pdrデータ(文字列配列)で返す</summary>
    Function Save() As String()
        Dim result(3) As String
        Dim data(8) As String
        result(0) = _version

        data(0) = CStr(_width)
        data(1) = CStr(_height)
        data(2) = CStr(_color_r)
        data(3) = CStr(_color_g)
        data(4) = CStr(_color_b)
        ' Writes the flag as stored, so a header saved right after Load carries only the lowest
        ' bit, while a value set through FlgOpt is written unmasked.
        data(5) = CStr(_flgOpt)
        data(6) = CStr(_optPoint)
        data(7) = CStr(_optLine)
        data(8) = CStr(_quality)
        result(1) = Join(data, ",")

        ' Shrinks the nine-slot buffer to six so that Join emits exactly the background fields;
        ' all six slots are overwritten below, so no option values carry into this line.
        Array.Resize(data, 6)

        data(0) = CStr(_flgBg)
        data(1) = _bgFilePath
        data(2) = CStr(_bgPosX)
        data(3) = CStr(_bgPosY)
        data(4) = CStr(_bgSize)
        data(5) = CStr(_bgTrans)
        result(2) = Join(data, ",")

        result(3) = CStr(_numPath)
        Return result
    End Function

    Public Function Clone() As PdrFileHeader
        ' A shallow copy is enough here: strings are immutable and the other fields are value
        ' types, so changing the copy never alters this header.
        Return CType(Me.MemberwiseClone, PdrFileHeader)
    End Function
    Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
        Return Me.Clone()
    End Function
End Class
