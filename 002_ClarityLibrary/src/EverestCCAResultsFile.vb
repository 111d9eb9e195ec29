''' <summary>
''' Names a CSV results file "CCAResults##" followed by the product type, "##" and the serial
''' number, and takes its file info from the given data store. The constructor throws
''' ArgumentException if either value is empty. CustomerName returns the product type passed in.
''' </summary>
Public Class EverestCCAResultsFile : Inherits CSVFile
    Public Const BaseName As String = "CCAResults"
    Private m_UnitSerialNumber As String
    Private m_ProductType As String

    Public ReadOnly Property CustomerName() As String
        Get
            Return m_ProductType
        End Get
    End Property

    Public Sub New(ByVal ds As CSVDataStore, ByVal sSerialNumber As String, ByVal sProductType As String)
        MyBase.New(64)
        Dim sFilename As String = ""

        If sSerialNumber.Length > 0 And sProductType.Length > 0 Then
            Dim kDelim As String = "##"
            sFilename = BaseName & kDelim & sProductType & kDelim & sSerialNumber
        Else : Throw New ArgumentException("Unit Serial Number and Product Type must be non-empty")
        End If

        m_FileInfo = ds.GetFileInfo(sFilename)
        m_ProductType = sProductType
        m_UnitSerialNumber = sSerialNumber

    End Sub

End Class
