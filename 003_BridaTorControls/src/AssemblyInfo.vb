Imports System.Windows

' The theme dictionary themes/generic.xaml in this assembly supplies the default styles of its
' controls; there are no theme-specific dictionaries.
<Assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)>
