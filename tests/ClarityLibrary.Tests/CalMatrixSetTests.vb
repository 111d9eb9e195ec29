''' <summary>
''' Checks CalMatrixSet with hand-built matrices. GetAsVector must fail while the set is empty. For
''' Margay2 it must give the RGB values and then the CGY values, and for Rainier ten values that
''' start with the RGB ones. FreqToXYZ must pick the RGB, CGY or averaged matrix from the
''' calibration type and the pattern, and throw for an unknown type. The shared constructor sets
''' ErrorReport.ShowMsgBox before any test in the class runs.
''' </summary>
Public Class CalMatrixSetTests
    Shared Sub New()
        ErrorReport.ShowMsgBox = False
    End Sub

    <Fact>
    Public Sub GetAsVectorGivesBackTheStoredLayout()
        Dim cms As New CalMatrixSet
        Dim v() As Single = Nothing
        Assert.False(cms.GetAsVector(v))
        Dim rgb() As Single = {1, 2, 3, 4, 5, 6, 7, 8, 9}
        Dim cgy() As Single = {11, 12, 13, 14, 15, 16, 17, 18, 19}
        cms.MatrixRGB.Copy1D(rgb)
        cms.MatrixCGY.Copy1D(cgy)
        cms.Type = CalibrationType.Margay2
        Assert.True(cms.GetAsVector(v))
        ' Margay2 gives all 18 values, the nine RGB ones first. SetToZero below is expected to
        ' reset the type to Unknown as well as to clear the matrices.
        Assert.Equal(rgb.Concat(cgy).ToArray(), v)
        cms.Type = CalibrationType.Rainier
        Assert.True(cms.GetAsVector(v))
        Assert.Equal(10, v.Length)
        Assert.Equal(rgb, v.Take(9).ToArray())
        cms.SetToZero()
        Assert.Equal(CalibrationType.Unknown, cms.Type)
        Assert.True(cms.MatrixCGY.IsZero)
    End Sub

    <Fact>
    Public Sub FreqToXYZPicksTheMatrixForTypeAndPattern()
        Dim cms As New CalMatrixSet
        ' Both matrices are symmetric, one diagonal and one anti-diagonal, so the expected
        ' products hold whether SetTo fills by rows or by columns.
        cms.MatrixRGB.SetTo(1, 0, 0, 0, 2, 0, 0, 0, 3)
        cms.MatrixCGY.SetTo(0, 0, 1, 0, 1, 0, 1, 0, 0)
        cms.MatrixAVG.Average(cms.MatrixRGB, cms.MatrixCGY)
        Dim f() As Single = {10, 20, 30}
        ' With f = (10, 20, 30), RGB gives (1·10, 2·20, 3·30) = (10, 40, 90). CGY swaps the first
        ' and third entries, giving (30, 20, 10).
        Assert.Equal(New Single() {10, 40, 90}, cms.FreqToXYZ(f, CalibrationType.Margay2, Display.ePatterns.patRed))
        Assert.Equal(New Single() {30, 20, 10}, cms.FreqToXYZ(f, CalibrationType.Margay2, Display.ePatterns.patCyan))
        ' The element-wise average has rows (0.5, 0, 0.5), (0, 1.5, 0) and (0.5, 0, 1.5), so white
        ' gives (5+15, 30, 5+45) = (20, 30, 50).
        Assert.Equal(New Single() {20, 30, 50}, cms.FreqToXYZ(f, CalibrationType.Margay2, Display.ePatterns.patWhite))
        ' Rainier is expected to use the RGB matrix even for the cyan pattern.
        Assert.Equal(New Single() {10, 40, 90}, cms.FreqToXYZ(f, CalibrationType.Rainier, Display.ePatterns.patCyan))
        Assert.Throws(Of InvalidOperationException)(Function() cms.FreqToXYZ(f, CalibrationType.Unknown, Display.ePatterns.patRed))
    End Sub
End Class
