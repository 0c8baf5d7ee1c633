Imports System.Runtime.InteropServices

''' <summary>
''' Structures passed by reference to the LED board DLL. Only User_FontSet's fields are set by this
''' program; the others are declared by the DLL's add functions, which nothing here calls.
''' </summary>
Public Class EQ2008_DataStruct
    ''' <summary>
    ''' Sequential layout hands the fields to the DLL in declaration order, so reordering, adding or
    ''' retyping a field shifts what the DLL reads.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure User_FontSet
        ''' <summary>
        ''' With the default Ansi character set, this string is marshalled as a pointer to an ANSI
        ''' string, not as characters inside the structure.
        ''' </summary>
        Public strFontName As String
        Public iFontSize As Integer
        ''' <summary>
        ''' By default each Boolean field here is marshalled as a four-byte Win32 BOOL, not as one
        ''' byte.
        ''' </summary>
        Public bFontBold As Boolean
        Public bFontItaic As Boolean
        Public bFontUnderline As Boolean
        Public colorFont As Integer
        Public iAlignStyle As Integer
        Public iVAlignerStyle As Integer
        Public iRowSpace As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure User_SingleText
        ''' <summary>
        ''' Each of these structures carries only a position and a size, as four integers in the
        ''' order X, Y, width, height.
        ''' </summary>
        Public iX, iY, iWidth, iHeight As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure User_Text
        Public iX, iY, iWidth, iHeight As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure User_DateTime
        Public iX, iY, iWidth, iHeight As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure User_Bmp
        Public iX, iY, iWidth, iHeight As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure User_MoveSet
        Public iX, iY, iWidth, iHeight As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure User_RTF
        Public iX, iY, iWidth, iHeight As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure User_Timer
        Public iX, iY, iWidth, iHeight As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure User_Temperature
        Public iX, iY, iWidth, iHeight As Integer
    End Structure
End Class
