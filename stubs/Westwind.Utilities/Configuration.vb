' Stand-in for Westwind.Utilities' configuration classes (Westwind.Utilities.Configuration): a settings
' class whose public properties a provider reads from and writes to a file, written from 002's App.vb.
' The file is XML: <configuration><Section><add key="Property" value="..."/>...</Section></configuration>.
Imports System.Globalization
Imports System.IO
Imports System.Xml

Namespace Westwind.Utilities.Configuration

    Public Interface IConfigurationProvider
        Property ConfigurationSection As String
        Function Read(Config As AppConfiguration) As Boolean
        Function Write(Config As AppConfiguration) As Boolean
    End Interface

    ''' <summary>Base of a settings class: its public read/write properties are the settings.</summary>
    Public MustInherit Class AppConfiguration
        Public Provider As IConfigurationProvider

        ''' <summary>
        ''' Takes Provider (by default OnCreateDefaultProvider's, for section SectionName, by default the
        ''' class name) and reads the settings through it.
        ''' </summary>
        Public Sub Initialize(Optional Provider As IConfigurationProvider = Nothing, Optional SectionName As String = Nothing, Optional ConfigData As Object = Nothing)
            If SectionName Is Nothing Then SectionName = Me.GetType().Name
            If Provider Is Nothing Then Provider = OnCreateDefaultProvider(SectionName, ConfigData)
            Me.Provider = Provider
            Provider.Read(Me)
        End Sub

        Protected MustOverride Function OnCreateDefaultProvider(SectionName As String, ConfigData As Object) As IConfigurationProvider
    End Class

    ''' <summary>
    ''' Keeps the settings in section ConfigurationSection of ConfigurationFile. This replacement encrypts
    ''' no property: PropertiesToEncrypt and EncryptionKey are kept but not applied.
    ''' </summary>
    Public Class ConfigurationFileConfigurationProvider(Of TAppConfiguration As {AppConfiguration, New})
        Implements IConfigurationProvider

        Public Property ConfigurationSection As String Implements IConfigurationProvider.ConfigurationSection
        Public Property ConfigurationFile As String
        Public Property PropertiesToEncrypt As String = ""
        Public Property EncryptionKey As String

        ''' <summary>
        ''' Sets Config's properties from the section's values (a value that does not convert is
        ''' skipped); a missing file or section is written from Config's current values.
        ''' </summary>
        Public Function Read(Config As AppConfiguration) As Boolean Implements IConfigurationProvider.Read
            Dim Section As XElement = Nothing
            Try
                Section = XDocument.Load(ConfigurationFile).Root.Element(ConfigurationSection)
            Catch ex As Exception When TypeOf ex Is IOException
            End Try
            If Section Is Nothing Then Return Write(Config)
            For Each Item As XElement In Section.Elements("add")
                Dim Prop = Config.GetType().GetProperty(CStr(Item.Attribute("key")))
                If Prop Is Nothing OrElse Not Prop.CanWrite Then Continue For
                Try
                    Prop.SetValue(Config, Convert.ChangeType(CStr(Item.Attribute("value")), Prop.PropertyType, CultureInfo.InvariantCulture))
                Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
                End Try
            Next
            Return True
        End Function

        ''' <summary>Writes Config's properties as the section, keeping the rest of the file.</summary>
        Public Function Write(Config As AppConfiguration) As Boolean Implements IConfigurationProvider.Write
            Dim Section As New XElement(ConfigurationSection)
            For Each Prop In Config.GetType().GetProperties()
                If Prop.CanRead AndAlso Prop.CanWrite AndAlso Prop.GetIndexParameters().Length = 0 Then
                    Section.Add(New XElement("add", New XAttribute("key", Prop.Name), New XAttribute("value", Convert.ToString(Prop.GetValue(Config), CultureInfo.InvariantCulture))))
                End If
            Next
            Try
                Dim Doc As XDocument
                Try
                    Doc = XDocument.Load(ConfigurationFile)
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is XmlException
                    Doc = New XDocument(New XElement("configuration"))
                End Try
                Doc.Root.Elements(ConfigurationSection).Remove()
                Doc.Root.Add(Section)
                Doc.Save(ConfigurationFile)
                Return True
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                Return False
            End Try
        End Function
    End Class

End Namespace
