Option Strict On
Option Explicit On

Namespace Core
''' <summary>
''' Holds one license as 16 bytes in mBuffer, each property reading or writing fixed byte positions.
''' The Friend constructor turns a key string into those bytes, runs Decode, and publishes the
''' result through Default when it passes.
''' </summary>
Public Class LicenseBase

#Region "Private Member variables"
    ''' <summary>
    ''' Always 16 bytes, the size of a Guid. Bytes 1 to 14 hold the fields below, and Decode uses
    ''' bytes 0 and 15 only to check the key.
    ''' </summary>
    Private mBuffer() As Byte
    Private mApplicationCode As Byte
    Private mLicenseKey As String = Nothing

    ''' <summary>
    ''' Stays Nothing until a Friend-constructed instance is unexpired and its ApplicationVersion is
    ''' at least the running assembly's major version. Each later instance that passes replaces it.
    ''' </summary>
    Public Shared ReadOnly Property [Default]() As LicenseBase
        Get
            Return defaultInstance
        End Get
    End Property
    Private Shared defaultInstance As LicenseBase
#End Region

#Region "Constructors"

    Private Sub New()
        ' --- Create a default instance
        mBuffer = Guid.NewGuid.ToByteArray
    End Sub

    ''' <summary>
    ''' New Guid throws on a string that is not in Guid format, and Decode throws ArgumentException
    ''' on a bad key. In both cases the object never reaches the assignment of defaultInstance.
    ''' </summary>
    Friend Sub New(ByVal applicationCode As Byte, ByVal licenseKey As String)
        mLicenseKey = licenseKey
        mBuffer = (New Guid(licenseKey)).ToByteArray
        mApplicationCode = applicationCode
        Decode()

        ' --- Return valid keys only
        If Me.LicenseExpirationDate > Now AndAlso _
        My.Application.Info.Version.Major <= Me.ApplicationVersion Then
            ' Decode accepts a license that expires today, because it compares against Now.Date.
            ' This test uses Now, so such a license is decoded but not published.
            defaultInstance = Me
        End If
    End Sub

    ''' <summary>
    ''' Writes the fields onto random Guid bytes without encoding them. Bytes 0 and 15 keep their
    ''' random values.
    ''' </summary>
    Private Sub New(ByVal applicationKey As Byte, _
                    ByVal applicationVersion As Byte, _
                    ByVal customerKey As Integer, _
                    ByVal distributorKey As Byte, _
                    ByVal licenseExpirationDate As Date, _
                    ByVal supportExpirationDate As Date, _
                    ByVal applicationData As Integer)
        mBuffer = Guid.NewGuid.ToByteArray
        Me.ApplicationCode = applicationKey
        Me.ApplicationVersion = applicationVersion
        Me.CustomerCode = customerKey
        Me.DistributorCode = distributorKey
        Me.LicenseExpirationDate = licenseExpirationDate
        Me.SupportExpirationDate = supportExpirationDate
        Me.ApplicationData = applicationData
    End Sub

#End Region

#Region "Properties"

    Protected Friend ReadOnly Property LicenseKey() As String
        Get
            Return mLicenseKey
        End Get
    End Property

    Public Property ApplicationCode() As Byte
        Get
            Return mBuffer(1)
        End Get
        Set(ByVal value As Byte)
            mBuffer(1) = value
        End Set
    End Property

    Public Property ApplicationVersion() As Byte
        Get
            Return mBuffer(2)
        End Get
        Set(ByVal value As Byte)
            mBuffer(2) = value
        End Set
    End Property

    Public Property CustomerCode() As Integer
        Get
            ' Big-endian 16-bit value: bytes &H12 and &H34 give &H1234 = 4660.
            Return mBuffer(3) * &H100 + mBuffer(4)
        End Get
        Set(ByVal value As Integer)
            ' VB "/" is floating division, but the masked value is a multiple of 256, so the
            ' quotient is exact. Bits above 16 are dropped.
            mBuffer(3) = CByte(((value And &HFF00) / &H100))
            mBuffer(4) = CByte((value And &HFF))
        End Set
    End Property

    Public Property DistributorCode() As Byte
        Get
            Return mBuffer(5)
        End Get
        Set(ByVal value As Byte)
            mBuffer(5) = value
        End Set
    End Property

    Public Property LicenseExpirationDate() As Date
        Get
            ' The year is stored as an offset from 2000 in one byte, so only years 2000 to 2255
            ' fit. If the bytes form no real date (for example month 0), the Date constructor
            ' throws.
            Return New Date(2000 + mBuffer(8), mBuffer(7), mBuffer(6))
        End Get
        Set(ByVal value As Date)
            mBuffer(6) = CByte(value.Day)
            mBuffer(7) = CByte(value.Month)
            mBuffer(8) = CByte(value.Year - 2000)
        End Set
    End Property

    Public Property SupportExpirationDate() As Date
        Get
            Return New Date(2000 + mBuffer(11), mBuffer(10), mBuffer(9))
        End Get
        Set(ByVal value As Date)
            mBuffer(9) = CByte(value.Day)
            mBuffer(10) = CByte(value.Month)
            mBuffer(11) = CByte(value.Year - 2000)
        End Set
    End Property

    Public Property ApplicationData() As Integer
        Get
            ' 24-bit big-endian value: bytes 1, 2, 3 give 65536 + 512 + 3 = 66051. The setter
            ' keeps only the low 24 bits.
            Return mBuffer(12) * &H10000 + mBuffer(13) * &H100 + mBuffer(14)
        End Get
        Set(ByVal value As Integer)
            mBuffer(12) = CByte(((value And &HFF0000) / &H10000))
            mBuffer(13) = CByte(((value And &HFF00) / &H100))
            mBuffer(14) = CByte((value And &HFF))
        End Set
    End Property

#End Region

#Region "Support methods"

    ''' <summary>
    ''' Byte 15 serves as scratch. The loop walks from byte 14 down to 1, and each byte i becomes
    ''' the XOR of the encoded bytes i+1 to 15. Afterwards byte 0 holds the XOR of encoded bytes 1
    ''' to 15, and byte 15 holds the XOR of all 16.
    ''' </summary>
    Private Sub Decode()
        Dim i As Integer
        Dim checksum As Integer
        Dim t As Integer
        ' --- First: decode
        t = Me.mBuffer(15)
        For i = 14 To 1 Step -1
            Me.mBuffer(15) = CByte(Me.mBuffer(i) Xor t)
            Me.mBuffer(i) = CByte(Me.mBuffer(15) Xor Me.mBuffer(i))
            t = Me.mBuffer(15)
        Next i
        Me.mBuffer(15) = CByte(Me.mBuffer(15) Xor Me.mBuffer(0))
        Me.mBuffer(0) = CByte(t)
        ' --- Then: calculate the Checksum
        For i = 0 To 15
            checksum += Me.mBuffer(i)
        Next
        ' --- Verify the Checksum
        If (Me.mBuffer(1) Xor Me.mBuffer(15)) <> (Me.mBuffer(0)) Then
            Throw New ArgumentException("Invalid license key")
        End If
        ' The byte sum is 0 only when every decoded byte is 0. Apart from that case, any
        ' application code other than the one passed to the constructor is rejected.
        If Me.ApplicationCode <> mApplicationCode AndAlso checksum <> 0 Then
            Throw New ArgumentException("The license is referring another product")
        End If
        If Me.LicenseExpirationDate < Now.Date Then
            Throw New ArgumentException("The license has expired")
        End If
    End Sub

#End Region

End Class
End Namespace
