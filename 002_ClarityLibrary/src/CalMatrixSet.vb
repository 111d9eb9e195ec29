''' <summary>
''' The CSB calibration matrices of one display: RGB, CGY and their average (AVG).
''' Margay2 stores 18 values (RGB in 0..8, CGY in 9..17); Rainier stores 10 values, of which
''' the first 9 are the one matrix used for every colour.
''' </summary>
Public Class CalMatrixSet
    Public MatrixRGB As New s33Matrix
    Public MatrixCGY As New s33Matrix
    Public MatrixAVG As New s33Matrix
    Public Type As CalibrationType = CalibrationType.Unknown

    Public Sub SetToZero()
        MatrixRGB.SetToZero()
        MatrixCGY.SetToZero()
        MatrixAVG.SetToZero()
        Type = CalibrationType.Unknown
    End Sub

    ''' <summary>
    ''' Fills v with the values as the display stores them. False when there is no calibration.
    ''' </summary>
    Public Function GetAsVector(ByRef v() As Single) As Boolean
        Dim rgb(8) As Single
        Dim cgy(8) As Single
        MatrixRGB.GetArray1D(rgb)
        MatrixCGY.GetArray1D(cgy)
        Select Case Type
            Case CalibrationType.Margay2
                ReDim v(17)
                Array.Copy(cgy, 0, v, 9, 9)
            Case CalibrationType.Rainier
                ReDim v(9)
            Case Else
                Return False
        End Select
        Array.Copy(rgb, v, 9)
        Return True
    End Function

    ''' <summary>
    ''' XYZ = matrix * freq. Margay2 uses RGB for the primaries, CGY for the secondaries and AVG
    ''' for the rest; Rainier uses its one matrix. Throws when there is no calibration.
    ''' </summary>
    Public Function FreqToXYZ(ByVal freq() As Single, ByVal calType As CalibrationType, ByVal pattern As Display.ePatterns) As Single()
        Select Case calType
            Case CalibrationType.Rainier
                Return MatrixRGB.MultiplyVector(freq)
            Case CalibrationType.Margay2
                Select Case pattern
                    Case Display.ePatterns.patRed, Display.ePatterns.patGreen, Display.ePatterns.patBlue, Display.ePatterns.patRedscale
                        Return MatrixRGB.MultiplyVector(freq)
                    Case Display.ePatterns.patCyan, Display.ePatterns.patYellow, Display.ePatterns.patMagenta, Display.ePatterns.patCyan2, Display.ePatterns.patYellow2
                        Return MatrixCGY.MultiplyVector(freq)
                    Case Else
                        Return MatrixAVG.MultiplyVector(freq)
                End Select
        End Select
        Throw New InvalidOperationException("No CSB calibration")
    End Function
End Class
