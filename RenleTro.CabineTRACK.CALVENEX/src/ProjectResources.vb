' Strongly typed access to CommonResources.resx and ExceptionResources.resx (texts of the bay tag's exceptions).

Friend Module CommonResources
    Private mResourceManager As Global.System.Resources.ResourceManager

    ''' <summary>
    ''' The manager is built on first read and reused. Its base name must match the embedded
    ''' CommonResources resource, or every GetString call throws MissingManifestResourceException.
    ''' </summary>
    Friend ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
        Get
            If mResourceManager Is Nothing Then mResourceManager = New Global.System.Resources.ResourceManager("RenleTro.CabineTRACK.CALVENEX.CommonResources", GetType(CommonResources).Assembly)
            Return mResourceManager
        End Get
    End Property

    Friend ReadOnly Property TooShort As String
        Get
            ' GetString looks up the key for the current UI culture and returns Nothing when the
            ' resource set has no such key.
            Return ResourceManager.GetString("TooShort")
        End Get
    End Property

    Friend ReadOnly Property TooLong As String
        Get
            Return ResourceManager.GetString("TooLong")
        End Get
    End Property
End Module

Friend Module ExceptionResources
    Private mResourceManager As Global.System.Resources.ResourceManager

    Friend ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
        Get
            ' ExceptionResources has its own manager and base name, so its keys are looked up only
            ' in ExceptionResources.resx.
            If mResourceManager Is Nothing Then mResourceManager = New Global.System.Resources.ResourceManager("RenleTro.CabineTRACK.CALVENEX.ExceptionResources", GetType(ExceptionResources).Assembly)
            Return mResourceManager
        End Get
    End Property

    Friend ReadOnly Property InvalidCharacters As String
        Get
            Return ResourceManager.GetString("InvalidCharacters")
        End Get
    End Property

    Friend ReadOnly Property InvalidCharacterRange As String
        Get
            Return ResourceManager.GetString("InvalidCharacterRange")
        End Get
    End Property

    Friend ReadOnly Property CalvenexTagAFIMismatchCALVENEX_BAYTAG As String
        Get
            ' Each key string is the property's own name, so renaming an entry in the .resx means
            ' changing the string here too.
            Return ResourceManager.GetString("CalvenexTagAFIMismatchCALVENEX_BAYTAG")
        End Get
    End Property
End Module
