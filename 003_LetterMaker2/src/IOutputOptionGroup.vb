' Contract for an output option group: load user settings from a configuration object, and
' initialize.
Imports System.Windows.Controls
Imports DevComponents.WpfRibbon


Public Interface IOutputOptionGroup
    Sub LoadUserSettings(ByVal config As CConfigInfo)
    Sub Init()
End Interface
