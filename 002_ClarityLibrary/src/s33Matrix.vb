' Holds a 3x3 single-precision matrix in the private array m, indexed by row and then column. Its
' operations overwrite that array in place. Most operations read other instances' arrays directly
' and write the result into this one, so a target object is created first and then filled. Invert
' shows this: it combines Determinant, Adjoint and DivideBy. Copy and GetArray move values to and
' from 2D arrays or row-major 1D arrays and skip the copy when the array is too small. Near-zero
' tests are left to MathSupport.NearZero.
Option Explicit On
Option Strict On

Public Class s33Matrix
    ''' <summary>
    ''' Row-major storage m(row, col) with bounds 0 to 2; all zero when constructed.
    ''' </summary>
    Private m(2, 2) As Single

    ' Public constructors
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Copies the values, so later changes to a do not affect this instance.
    ''' </summary>
    Public Sub New(ByVal a As s33Matrix)
        Copy(a)
    End Sub
    Public Sub New(ByVal m00 As Single, ByVal m01 As Single, ByVal m02 As Single, _
    ByVal m10 As Single, ByVal m11 As Single, ByVal m12 As Single, _
    ByVal m20 As Single, ByVal m21 As Single, ByVal m22 As Single)

        m(0, 0) = m00
        m(0, 1) = m01
        m(0, 2) = m02
        m(1, 0) = m10
        m(1, 1) = m11
        m(1, 2) = m12
        m(2, 0) = m20
        m(2, 1) = m21
        m(2, 2) = m22
    End Sub

    ' Public operations
    Public Sub SetTo(ByVal m00 As Single, ByVal m01 As Single, ByVal m02 As Single, _
    ByVal m10 As Single, ByVal m11 As Single, ByVal m12 As Single, _
    ByVal m20 As Single, ByVal m21 As Single, ByVal m22 As Single)
        m(0, 0) = m00
        m(0, 1) = m01
        m(0, 2) = m02
        m(1, 0) = m10
        m(1, 1) = m11
        m(1, 2) = m12
        m(2, 0) = m20
        m(2, 1) = m21
        m(2, 2) = m22
    End Sub
    Public Sub SetToZero()
        m(0, 0) = 0.0F
        m(0, 1) = 0.0F
        m(0, 2) = 0.0F
        m(1, 0) = 0.0F
        m(1, 1) = 0.0F
        m(1, 2) = 0.0F
        m(2, 0) = 0.0F
        m(2, 1) = 0.0F
        m(2, 2) = 0.0F
    End Sub
    ''' <summary>
    ''' As the default property it is read as matrix(minVal, maxVal) and is true only when every
    ''' element lies in the closed range. The identity matrix gives true for (0, 1) and false for
    ''' (0.5, 1).
    ''' </summary>
    Default Public ReadOnly Property InBounds(ByVal minVal As Single, ByVal maxVal As Single) As Boolean
        Get
            Dim i As Integer
            Dim j As Integer
            For i = 0 To 2
                For j = 0 To 2
                    If m(i, j) < minVal OrElse m(i, j) > maxVal Then
                        Return False
                    End If
                Next
            Next
            Return True
        End Get
    End Property

    ' Public properties
    Public ReadOnly Property IsZero() As Boolean
        Get
            Dim i As Integer
            Dim j As Integer
            For i = 0 To 2
                For j = 0 To 2
                    ' The comparison is exact, so a tiny residue such as 1E-7 counts as nonzero;
                    ' RoundToZero can clear such values first.
                    If m(i, j) <> 0.0# Then Return False
                Next
            Next
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Reads a row-major array: a(0..2) become row 0, a(3..5) row 1 and a(6..8) row 2.
    ''' </summary>
    Public Sub Copy1D(ByVal a() As Single)
        ' An array with fewer than nine elements leaves the matrix unchanged and raises no error.
        If a.GetUpperBound(0) <= 7 Then Exit Sub

        m(0, 0) = a(0)
        m(0, 1) = a(1)
        m(0, 2) = a(2)
        m(1, 0) = a(3)
        m(1, 1) = a(4)
        m(1, 2) = a(5)
        m(2, 0) = a(6)
        m(2, 1) = a(7)
        m(2, 2) = a(8)
    End Sub
    Public Sub Copy(ByVal a(,) As Single)
        ' Each dimension needs an upper bound of at least 2; a smaller array leaves the matrix
        ' unchanged.
        If a.GetUpperBound(0) <= 1 OrElse a.GetUpperBound(1) <= 1 Then Exit Sub

        m(0, 0) = a(0, 0)
        m(0, 1) = a(0, 1)
        m(0, 2) = a(0, 2)
        m(1, 0) = a(1, 0)
        m(1, 1) = a(1, 1)
        m(1, 2) = a(1, 2)
        m(2, 0) = a(2, 0)
        m(2, 1) = a(2, 1)
        m(2, 2) = a(2, 2)
    End Sub
    Public Sub Copy(ByVal A As s33Matrix)
        ' Another instance's private array can be read here because access is checked per class.
        Copy(A.m)
    End Sub
    Public Function Determinant() As Single
        'returns the determinant of the matrix m
        ' m = a b c
        '     d e f
        '     g h j
        ' |m| = a(ej-fh)-b(dj-fg)+c(dh-eg)

        Dim minor00 As Single = m(1, 1) * m(2, 2) - m(2, 1) * m(1, 2)
        ' Each minor is the 2x2 determinant left after deleting row 0 and that column. The middle
        ' term is subtracted to give the alternating cofactor signs. For diag(2, 3, 4), minor00 is
        ' 12 and the others are 0, so the result is 24.
        Dim minor01 As Single = m(1, 0) * m(2, 2) - m(2, 0) * m(1, 2)
        Dim minor02 As Single = m(1, 0) * m(2, 1) - m(2, 0) * m(1, 1)

        Return m(0, 0) * minor00 - m(0, 1) * minor01 + m(0, 2) * minor02
    End Function
    Public Sub Adjoint(ByVal A As s33Matrix)
        'places the adjoint of the matrix A in m

        Dim x11 As Single = A.m(1, 1) * A.m(2, 2) - A.m(2, 1) * A.m(1, 2)
        ' Each x is the minor of A's element at the transposed position; x21, for example, deletes
        ' row 0 and column 1. All nine are computed before SetTo writes, so A may be this same
        ' matrix.
        Dim x21 As Single = A.m(1, 0) * A.m(2, 2) - A.m(2, 0) * A.m(1, 2)
        Dim x31 As Single = A.m(1, 0) * A.m(2, 1) - A.m(2, 0) * A.m(1, 1)
        Dim x12 As Single = A.m(0, 1) * A.m(2, 2) - A.m(2, 1) * A.m(0, 2)
        Dim x22 As Single = A.m(0, 0) * A.m(2, 2) - A.m(2, 0) * A.m(0, 2)
        Dim x32 As Single = A.m(0, 0) * A.m(2, 1) - A.m(2, 0) * A.m(0, 1)
        Dim x13 As Single = A.m(0, 1) * A.m(1, 2) - A.m(1, 1) * A.m(0, 2)
        Dim x23 As Single = A.m(0, 0) * A.m(1, 2) - A.m(1, 0) * A.m(0, 2)
        Dim x33 As Single = A.m(0, 0) * A.m(1, 1) - A.m(1, 0) * A.m(0, 1)

        ' The alternating minus signs turn the minors into cofactors; for diag(2, 3, 4) the result
        ' is diag(12, 8, 6).
        SetTo(x11, -x12, x13, -x21, x22, -x23, x31, -x32, x33)
    End Sub
    Public Function DivideBy(ByVal divisor As Single) As Boolean
        'divides the matrix m by the scalar divisor
        'if the absolute value of divisor is, for all
        'practical purposes, zero, then the matrix is
        'not divided and the function returns false
        'otherwise each element of m is divided by
        'divisor and the function returns true

        If MathSupport.NearZero(divisor) Then
            Return False
        Else
            Dim i As Integer
            Dim j As Integer
            ' On success every element is divided in place; when the divisor is near zero the
            ' matrix is left untouched.
            For i = 0 To 2
                For j = 0 To 2
                    m(i, j) /= divisor
                Next
            Next
            Return True
        End If
    End Function
    Public Sub GetArray(ByRef a(,) As Single)
        ' The caller's array must already be allocated with both upper bounds at least 2;
        ' otherwise nothing is written.
        If a.GetUpperBound(0) <= 1 OrElse a.GetUpperBound(1) <= 1 Then Exit Sub
        a(0, 0) = m(0, 0)
        a(0, 1) = m(0, 1)
        a(0, 2) = m(0, 2)
        a(1, 0) = m(1, 0)
        a(1, 1) = m(1, 1)
        a(1, 2) = m(1, 2)
        a(2, 0) = m(2, 0)
        a(2, 1) = m(2, 1)
        a(2, 2) = m(2, 2)
    End Sub
    Public Sub GetArray1D(ByRef a() As Single)
        ' Writes row-major into a caller-allocated array of at least nine elements, the reverse of
        ' Copy1D.
        If a.GetUpperBound(0) <= 7 Then Exit Sub
        a(0) = m(0, 0)
        a(1) = m(0, 1)
        a(2) = m(0, 2)
        a(3) = m(1, 0)
        a(4) = m(1, 1)
        a(5) = m(1, 2)
        a(6) = m(2, 0)
        a(7) = m(2, 1)
        a(8) = m(2, 2)
    End Sub
    Public Function Invert(ByVal A As s33Matrix) As Boolean
        'places the inverse of the matrix A in m
        Dim d As Single = A.Determinant()
        ' A singular input leaves this matrix all zero and returns False, so callers check the
        ' result before using the matrix.
        If MathSupport.NearZero(d) Then
            ' the matrix A is singular, return a zero matrix
            SetToZero()

            Return False
        Else
            ' The inverse is the adjoint divided by the determinant. Continuing the diag(2, 3, 4)
            ' example, diag(12, 8, 6) divided by 24 gives diag(0.5, 0.333..., 0.25).
            Adjoint(A)   ' adjoint vice inverse to avoid roundoff error
            DivideBy(d)

            Return True
        End If
    End Function
    ''' <summary>
    ''' Computes A times B in that order: element (i, j) is the dot product of row i of A and column
    ''' j of B.
    ''' </summary>
    Public Sub Multiply(ByVal A As s33Matrix, ByVal B As s33Matrix)
        'returns matrix A*B in m

        m(0, 0) = (A.m(0, 0) * B.m(0, 0)) + (A.m(0, 1) * B.m(1, 0)) + (A.m(0, 2) * B.m(2, 0))
        m(0, 1) = (A.m(0, 0) * B.m(0, 1)) + (A.m(0, 1) * B.m(1, 1)) + (A.m(0, 2) * B.m(2, 1))
        m(0, 2) = (A.m(0, 0) * B.m(0, 2)) + (A.m(0, 1) * B.m(1, 2)) + (A.m(0, 2) * B.m(2, 2))

        m(1, 0) = (A.m(1, 0) * B.m(0, 0)) + (A.m(1, 1) * B.m(1, 0)) + (A.m(1, 2) * B.m(2, 0))
        m(1, 1) = (A.m(1, 0) * B.m(0, 1)) + (A.m(1, 1) * B.m(1, 1)) + (A.m(1, 2) * B.m(2, 1))
        m(1, 2) = (A.m(1, 0) * B.m(0, 2)) + (A.m(1, 1) * B.m(1, 2)) + (A.m(1, 2) * B.m(2, 2))

        m(2, 0) = (A.m(2, 0) * B.m(0, 0)) + (A.m(2, 1) * B.m(1, 0)) + (A.m(2, 2) * B.m(2, 0))
        m(2, 1) = (A.m(2, 0) * B.m(0, 1)) + (A.m(2, 1) * B.m(1, 1)) + (A.m(2, 2) * B.m(2, 1))
        m(2, 2) = (A.m(2, 0) * B.m(0, 2)) + (A.m(2, 1) * B.m(1, 2)) + (A.m(2, 2) * B.m(2, 2))
    End Sub
    Public Function MultiplyVector(ByVal v() As Single) As Single()
        'multiply the 3D vector v by the 3x3 matrix m and place
        'the result in the output vector out
        Dim out(2) As Single
        ' A vector with fewer than three elements yields the zero vector instead of an error;
        ' elements beyond index 2 are ignored.
        If v.GetUpperBound(0) <= 1 Then Return out
        ' Treats v as a column vector, so out is m times v; with the identity matrix, out equals
        ' v.
        out(0) = (m(0, 0) * v(0)) + (m(0, 1) * v(1)) + (m(0, 2) * v(2))
        out(1) = (m(1, 0) * v(0)) + (m(1, 1) * v(1)) + (m(1, 2) * v(2))
        out(2) = (m(2, 0) * v(0)) + (m(2, 1) * v(1)) + (m(2, 2) * v(2))
        Return out
    End Function
    ''' <summary>
    ''' The 0.5 factor is a Double, so each sum is halved in double precision and narrowed with
    ''' CSng. Each element is computed separately, so A or B may be this matrix.
    ''' </summary>
    Public Sub Average(ByVal A As s33Matrix, ByVal B As s33Matrix)
        'averages matrices A and B and returns the result in this
        m(0, 0) = CSng(0.5 * (A.m(0, 0) + B.m(0, 0)))
        m(0, 1) = CSng(0.5 * (A.m(0, 1) + B.m(0, 1)))
        m(0, 2) = CSng(0.5 * (A.m(0, 2) + B.m(0, 2)))
        m(1, 0) = CSng(0.5 * (A.m(1, 0) + B.m(1, 0)))
        m(1, 1) = CSng(0.5 * (A.m(1, 1) + B.m(1, 1)))
        m(1, 2) = CSng(0.5 * (A.m(1, 2) + B.m(1, 2)))
        m(2, 0) = CSng(0.5 * (A.m(2, 0) + B.m(2, 0)))
        m(2, 1) = CSng(0.5 * (A.m(2, 1) + B.m(2, 1)))
        m(2, 2) = CSng(0.5 * (A.m(2, 2) + B.m(2, 2)))
    End Sub
    ''' <summary>
    ''' The Single elements of m widen to Double in each product, so the result keeps the double
    ''' precision of v.
    ''' </summary>
    Public Function MultiplyVector(ByVal v() As Double) As Double()
        'same as single vector function, but works with doubles
        Dim out(2) As Double
        If v.GetUpperBound(0) <= 1 Then Return out
        out(0) = (m(0, 0) * v(0)) + (m(0, 1) * v(1)) + (m(0, 2) * v(2))
        out(1) = (m(1, 0) * v(0)) + (m(1, 1) * v(1)) + (m(1, 2) * v(2))
        out(2) = (m(2, 0) * v(0)) + (m(2, 1) * v(1)) + (m(2, 2) * v(2))
        Return out
    End Function
    Public Sub RoundToZero()
        'sets the elements of matrix m that are nonzero within numerical
        'error to zero.
        Dim i As Integer, j As Integer
        For i = 0 To 2
            For j = 0 To 2
                ' Only elements that MathSupport.NearZero accepts become an exact zero; all others
                ' keep their value.
                If MathSupport.NearZero(m(i, j)) Then m(i, j) = 0
            Next
        Next
    End Sub
    Public Sub Round(ByVal digits As Integer)
        Dim i As Integer, j As Integer
        For i = 0 To 2
            For j = 0 To 2
                ' Rounds through Double with the default midpoint rule of Math.Round, which rounds
                ' to even, so 0.125 with digits 2 becomes 0.12. A digits value outside 0 to 15
                ' makes Math.Round throw.
                m(i, j) = CSng(Math.Round(CDbl(m(i, j)), digits))
            Next
        Next
    End Sub

End Class
