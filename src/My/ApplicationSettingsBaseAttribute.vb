Namespace Global.System.Configuration

    ''' <summary>
    ''' Marks a property of the settings class as a setting; it carries no data.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public Class ApplicationSettingsBaseAttribute
        Inherits Attribute
    End Class

End Namespace
