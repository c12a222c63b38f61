' Stand-in for the Extended WPF Toolkit: the XAML namespace that maps its types.
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/toolkit", "Xceed.Wpf.Toolkit")>
<Assembly: XmlnsPrefix("http://schemas.xceed.com/wpf/xaml/toolkit", "xctk")>
