Imports System.Drawing.Imaging
Imports System.IO

''' <summary>Opens a .pdr file, prints its canvas size and path count, and renders it as a PNG.</summary>
Module Program
    Function Main(ByVal args() As String) As Integer
        Dim pdr As PdrClass
        Try
            pdr = New PdrClass(args(0))
        Catch ex As IOException
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
        Dim header As PdrFileHeader = pdr.GetPdrFileHeader

        Console.WriteLine("{0} x {1} px, {2} paths", header.Width, header.Height, pdr.GetPathCount)
        Dim draw As New PdrDraw(pdr)
        draw.GetImage.Save(args(1), ImageFormat.Png)
        Return 0
    End Function
End Module
