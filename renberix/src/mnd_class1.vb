' Declares structures that each wrap one two-dimensional Single array with bounds fixed by a
' VBFixedArray attribute; the array stays Nothing until Initialize is called, which allocates it
' with those same bounds.
Imports System.Math
Public Class mnd_class1

    Structure f15_14s
        ''' <summary>
        ''' VB upper bounds are inclusive, so fd holds 14 by 15 elements, indexed 0 to 13 and 0 to
        ''' 14.
        ''' </summary>
        <VBFixedArray(13, 14)> Dim fd(,) As Single
        Public Sub Initialize()
            ReDim fd(13, 14)
        End Sub
    End Structure

    Structure f367_14s
        <VBFixedArray(13, 366)> Dim fd(,) As Single
        Public Sub Initialize()
            ReDim fd(13, 366)
        End Sub
    End Structure

    Structure f8762_4s
        <VBFixedArray(3, 8761)> Dim fd(,) As Single
        Public Sub Initialize()
            ReDim fd(3, 8761)
        End Sub
    End Structure

    Structure f8762_14s
        <VBFixedArray(13, 8761)> Dim fd(,) As Single
        Public Sub Initialize()
            ReDim fd(13, 8761)
        End Sub
    End Structure

    Structure f525602_4s
        ''' <summary>
        ''' At 4 by 525602 Singles of 4 bytes each, Initialize allocates about 8.4 million bytes.
        ''' </summary>
        <VBFixedArray(3, 525601)> Dim fd(,) As Single
        Public Sub Initialize()
            ReDim fd(3, 525601)
        End Sub
    End Structure

    Structure f525602_14s
        <VBFixedArray(13, 525601)> Dim fd(,) As Single
        Public Sub Initialize()
            ReDim fd(13, 525601)
        End Sub
    End Structure

    Structure impdata
        <VBFixedArray(3, 11)> Dim fd(,) As Single
        Public Sub Initialize()
            ReDim fd(3, 11)
        End Sub
    End Structure

End Class
