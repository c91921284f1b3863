' Stand-in for MapTools.ShapeLib, the .NET wrapper of the C library shapelib, which no registry
' serves. Only the DBF members the program calls; each hands on to Debian's shapelib
' (libshp.so.2, package libshp2). Field text is decoded as Windows-1251.
Imports System.Runtime.InteropServices

Namespace Global.MapTools
    Public Class ShapeLib
        Private Const LibShp As String = "libshp.so.2"

        Public Enum DBFFieldType
            FTString
            FTInteger
            FTDouble
            FTLogical
            FTDate
            FTInvalid
        End Enum

        <DllImport(LibShp, EntryPoint:="DBFOpen", CharSet:=CharSet.Ansi)>
        Private Shared Function NativeOpen(ByVal szDBFFile As String, ByVal szAccess As String) As IntPtr
        End Function
        <DllImport(LibShp)>
        Public Shared Sub DBFClose(ByVal hDBF As IntPtr)
        End Sub
        <DllImport(LibShp)>
        Public Shared Function DBFGetFieldCount(ByVal hDBF As IntPtr) As Integer
        End Function
        <DllImport(LibShp)>
        Public Shared Function DBFGetRecordCount(ByVal hDBF As IntPtr) As Integer
        End Function
        <DllImport(LibShp)>
        Public Shared Function DBFReadIntegerAttribute(ByVal hDBF As IntPtr, ByVal iShape As Integer, ByVal iField As Integer) As Integer
        End Function
        <DllImport(LibShp)>
        Public Shared Function DBFReadDoubleAttribute(ByVal hDBF As IntPtr, ByVal iShape As Integer, ByVal iField As Integer) As Double
        End Function

        <DllImport(LibShp, EntryPoint:="DBFGetFieldInfo")>
        Private Shared Function NativeGetFieldInfo(ByVal hDBF As IntPtr, ByVal iField As Integer, ByVal szFieldName As Byte(), ByRef pnWidth As Integer, ByRef pnDecimals As Integer) As DBFFieldType
        End Function
        <DllImport(LibShp, EntryPoint:="DBFReadStringAttribute")>
        Private Shared Function NativeReadString(ByVal hDBF As IntPtr, ByVal iShape As Integer, ByVal iField As Integer) As IntPtr
        End Function
        <DllImport(LibShp, EntryPoint:="DBFReadLogicalAttribute")>
        Private Shared Function NativeReadLogical(ByVal hDBF As IntPtr, ByVal iShape As Integer, ByVal iField As Integer) As IntPtr
        End Function

        ''' <summary>The program joins paths with "\", which the C library would take literally.</summary>
        Public Shared Function DBFOpen(ByVal szDBFFile As String, ByVal szAccess As String) As IntPtr
            Return NativeOpen(szDBFFile.Replace("\"c, IO.Path.DirectorySeparatorChar), szAccess)
        End Function

        Public Shared Function DBFGetFieldInfo(ByVal hDBF As IntPtr, ByVal iField As Integer, ByVal FieldName As System.Text.StringBuilder, ByRef Width As Integer, ByRef Decimals As Integer) As DBFFieldType
            ' shapelib writes at most 11 characters and the closing zero.
            Dim Name(11) As Byte
            Dim res As DBFFieldType = NativeGetFieldInfo(hDBF, iField, Name, Width, Decimals)
            FieldName.Clear()
            FieldName.Append(Ansi(Name))
            Return res
        End Function

        Public Shared Function DBFReadStringAttribute(ByVal hDBF As IntPtr, ByVal iShape As Integer, ByVal iField As Integer) As String
            Return Ansi(NativeReadString(hDBF, iShape, iField))
        End Function

        ''' <summary>shapelib gives the stored character: T, t, Y and y are True.</summary>
        Public Shared Function DBFReadLogicalAttribute(ByVal hDBF As IntPtr, ByVal iShape As Integer, ByVal iField As Integer) As Boolean
            Dim s As String = Ansi(NativeReadLogical(hDBF, iShape, iField))
            Return s <> "" AndAlso "TtYy".Contains(s.Substring(0, 1))
        End Function

        ''' <summary>shapelib 1.5 has no date reader: the field text YYYYMMDD is read as a date.</summary>
        Public Shared Function DBFReadDateAttribute(ByVal hDBF As IntPtr, ByVal iShape As Integer, ByVal iField As Integer) As Date
            Return Date.ParseExact(DBFReadStringAttribute(hDBF, iShape, iField), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Ansi(ByVal Text As IntPtr) As String
            If Text = IntPtr.Zero Then Return ""
            Dim n As Integer = 0
            While Marshal.ReadByte(Text, n) <> 0
                n += 1
            End While
            Dim Bytes(n - 1) As Byte
            Marshal.Copy(Text, Bytes, 0, n)
            Return Ansi(Bytes)
        End Function

        Private Shared Function Ansi(ByVal Bytes As Byte()) As String
            Dim n As Integer = Array.IndexOf(Bytes, CByte(0))
            If n < 0 Then n = Bytes.Length
            Return System.Text.Encoding.GetEncoding(1251).GetString(Bytes, 0, n)
        End Function
    End Class
End Namespace
