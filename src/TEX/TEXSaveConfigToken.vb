' Holds the options OnSave reads: the pixel format, the 32-bit flags value for the header, and the
' mip level count. Clone copies all three values through the protected constructor, and the class
' is marked Serializable.
Imports PaintDotNet

Namespace TEX
    <Serializable()> _
    Public Class TEXSaveConfigToken
        Inherits SaveConfigToken

        Private numMips As Integer
        Public Property Mipmaps() As Integer
            Get
                Return numMips
            End Get
            Set(ByVal value As Integer)
                numMips = value
            End Set
        End Property
        Private flagsVal As Integer
        Public Property Flags() As Integer
            Get
                Return flagsVal
            End Get
            Set(ByVal value As Integer)
                flagsVal = value
            End Set
        End Property
        ''' <summary>
        ''' The value is stored as an Integer and converted to and from TEXSaveType by ImageType.
        ''' </summary>
        Private saveType As Integer
        Public Property ImageType() As TEXSaveType
            Get
                Return CType(saveType, TEXSaveType)
            End Get
            Set(ByVal value As TEXSaveType)
                saveType = CInt(value)
            End Set
        End Property

        Public Sub New(ByVal saveType As TEXSaveType, ByVal flags As Integer, ByVal mips As Integer)
            MyBase.New()
            Me.Mipmaps = mips
            ' The parameter saveType hides the field, so Me is needed to reach the field.
            Me.saveType = CInt(saveType)
            Me.Flags = flags
            Validate()
        End Sub

        Protected Sub New(ByVal copyMe As TEXSaveConfigToken)
            MyBase.New()
            Me.saveType = CInt(copyMe.ImageType)
            Me.Flags = copyMe.Flags
            Me.Mipmaps = copyMe.Mipmaps
        End Sub

        Public Overrides Function Clone() As Object
            Return New TEXSaveConfigToken(Me)
        End Function

        ''' <summary>
        ''' Validate is empty, so any flags or mip count is accepted. OnSave writes no mips when
        ''' Mipmaps is 0 or less.
        ''' </summary>
        Public Overrides Sub Validate()

        End Sub

        ''' <summary>
        ''' OnSave writes type code 18 for bits32, 17 for bits24 and 1 for bits8. The enum values
        ''' themselves never reach the file.
        ''' </summary>
        Public Enum TEXSaveType As Integer
            bits32 = 1
            bits24 = 0
            bits8 = 2
        End Enum

    End Class

End Namespace
