''' <summary>
''' Declares structures that each hold one Single array, with its upper bounds written twice: in the
''' VBFixedArray attribute and in the ReDim inside Initialize. In a new instance the array is
''' Nothing, so Initialize must run before any element is used or the structure is passed to FileGet
''' or FilePut. Those functions read the attribute to size fixed-length records. The two bound pairs
''' must be edited together, because the attribute sets the record size while ReDim sets the memory
''' actually allocated.
''' </summary>
Public Class mnd_class1

    Public Structure impdata
        ''' <summary>
        ''' Each bound is an inclusive upper index from zero, so VBFixedArray(10, 11) gives 11 rows
        ''' by 12 columns, 132 Singles.
        ''' </summary>
        <VBFixedArray(10, 11)> Dim fd(,) As Single
        Public Sub Initialize()
            ' Calling Initialize again replaces the array with a fresh zero-filled one, because
            ' ReDim without Preserve discards the earlier contents.
            ReDim fd(10, 11)
        End Sub
    End Structure

    Public Structure get_sp_data
        <VBFixedArray(2, 8783)> Dim fd(,) As Single
        Public Sub Initialize()
            ReDim fd(2, 8783)
        End Sub
    End Structure

    Public Structure f1232_168s
        <VBFixedArray(167, 1231)> Dim fd(,) As Single
        Public Sub Initialize()
            ReDim fd(167, 1231)
        End Sub
    End Structure

    Public Structure f8784_2s
        <VBFixedArray(1, 8783)> Dim fd(,) As Single
        Public Sub Initialize()
            ReDim fd(1, 8783)
        End Sub
    End Structure
    Public Structure f8784_21s
        <VBFixedArray(20, 8783)> Dim fd(,) As Single
        Public Sub Initialize()
            ReDim fd(20, 8783)
        End Sub
    End Structure
    Public Structure f8784_31s
        <VBFixedArray(30, 8783)> Dim fd(,) As Single
        Public Sub Initialize()
            ReDim fd(30, 8783)
        End Sub
    End Structure
    Public Structure f8784_36s
        <VBFixedArray(35, 8783)> Dim fd(,) As Single
        Public Sub Initialize()
            ReDim fd(35, 8783)
        End Sub
    End Structure
    Public Structure f527043_10s
        ''' <summary>
        ''' This array holds 10 by 527043 Singles, 5,270,430 elements at 4 bytes each, about 21 MB,
        ''' allocated on every Initialize call.
        ''' </summary>
        <VBFixedArray(9, 527042)> Dim fd(,) As Single
        Public Sub Initialize()
            ReDim fd(9, 527042)
        End Sub
    End Structure

    Public Structure f13_63s
        <VBFixedArray(62, 12)> Dim fd(,) As Single
        Public Sub Initialize()
            ReDim fd(62, 12)
        End Sub
    End Structure

    Public Structure f39_15s
        <VBFixedArray(14, 38)> Dim fd(,) As Single
        Public Sub Initialize()
            ReDim fd(14, 38)
        End Sub
    End Structure
    Public Structure f15_15s
        <VBFixedArray(14, 14)> Dim fd(,) As Single
        Public Sub Initialize()
            ReDim fd(14, 14)
        End Sub
    End Structure
    Public Structure f525602_15s
        <VBFixedArray(14, 525601)> Dim fd(,) As Single
        Public Sub Initialize()
            ReDim fd(14, 525601)
        End Sub
    End Structure
    Public Structure f8762_15s
        <VBFixedArray(14, 8761)> Dim fd(,) As Single
        Public Sub Initialize()
            ReDim fd(14, 8761)
        End Sub
    End Structure
    Public Structure f8762_6s
        <VBFixedArray(5, 8761)> Dim fd(,) As Single
        Public Sub Initialize()
            ReDim fd(5, 8761)
        End Sub
    End Structure
    Public Structure f26282_15s
        <VBFixedArray(14, 28281)> Dim fd(,) As Single
        Public Sub Initialize()
            ReDim fd(14, 28281)
        End Sub
    End Structure
    Public Structure f367_15s
        <VBFixedArray(14, 366)> Dim fd(,) As Single
        Public Sub Initialize()
            ReDim fd(14, 366)
        End Sub
    End Structure

    Public Structure pa3
        ''' <summary>
        ''' This array is one-dimensional, so bound 3 gives four elements, indices 0 through 3.
        ''' </summary>
        <VBFixedArray(3)> Dim fd() As Single
        Public Sub Initialize()
            ReDim fd(3)
        End Sub
    End Structure
    Public Structure pa2
        <VBFixedArray(2)> Dim fd() As Single
        Public Sub Initialize()
            ReDim fd(2)
        End Sub
    End Structure
    Public Structure f40s
        <VBFixedArray(39)> Dim fd() As Single
        Public Sub Initialize()
            ReDim fd(39)
        End Sub
    End Structure

    Public Structure f8784_52s
        ''' <summary>
        ''' This array is 52 rows by 8784 columns, 456,768 Singles in all.
        ''' </summary>
        <VBFixedArray(51, 8783)> Dim fd(,) As Single
        Public Sub Initialize()
            ReDim fd(51, 8783)
        End Sub
    End Structure
    Public Structure f8764_4s
        <VBFixedArray(3, 8783)> Dim fd(,) As Single
        Public Sub Initialize()
            ReDim fd(3, 8783)
        End Sub
    End Structure

End Class
