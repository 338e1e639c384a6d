' Strongly typed access to My/Resources/Resources.resx (the employee tag's texts and formats).

Namespace My.Resources

    Friend Module Resources
        Private mResourceManager As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
            Get
                If mResourceManager Is Nothing Then mResourceManager = New Global.System.Resources.ResourceManager("RenleTro.CabineTRACK.CALVENEX.Resources", GetType(Resources).Assembly)
                Return mResourceManager
            End Get
        End Property

        Friend ReadOnly Property FieldIdBadgeId As String
            Get
                Return ResourceManager.GetString("FieldIdBadgeId")
            End Get
        End Property

        Friend ReadOnly Property UriTagFormatMellelioTagStandard As String
            Get
                Return ResourceManager.GetString("UriTagFormatMellelioTagStandard")
            End Get
        End Property

        Friend ReadOnly Property UriTagFormatMellelioTag As String
            Get
                Return ResourceManager.GetString("UriTagFormatMellelioTag")
            End Get
        End Property

        Friend ReadOnly Property UriScheme As String
            Get
                Return ResourceManager.GetString("UriScheme")
            End Get
        End Property

        Friend ReadOnly Property FormatUriWithoutScheme As String
            Get
                Return ResourceManager.GetString("FormatUriWithoutScheme")
            End Get
        End Property

        Friend ReadOnly Property FormatHex As String
            Get
                Return ResourceManager.GetString("FormatHex")
            End Get
        End Property

        Friend ReadOnly Property FormatHexStr As String
            Get
                Return ResourceManager.GetString("FormatHexStr")
            End Get
        End Property

        Friend ReadOnly Property EmployeeBadgeIdNull As String
            Get
                Return ResourceManager.GetString("EmployeeBadgeIdNull")
            End Get
        End Property

        Friend ReadOnly Property EmployeeBadgeIdEmpty As String
            Get
                Return ResourceManager.GetString("EmployeeBadgeIdEmpty")
            End Get
        End Property

        Friend ReadOnly Property EmployeeBadgeIdGreaterThan8 As String
            Get
                Return ResourceManager.GetString("EmployeeBadgeIdGreaterThan8")
            End Get
        End Property

        Friend ReadOnly Property EmployeeBadgeIdUriFriendlyRegex As String
            Get
                Return ResourceManager.GetString("EmployeeBadgeIdUriFriendlyRegex")
            End Get
        End Property

        Friend ReadOnly Property InvalidAFIError As String
            Get
                Return ResourceManager.GetString("InvalidAFIError")
            End Get
        End Property

        ''' <summary>The NUL padding removed from decoded badge text (a .resx cannot hold U+0000).</summary>
        Friend ReadOnly Property FormatControlCharacters As String
            Get
                Return ChrW(0)
            End Get
        End Property
    End Module
End Namespace
