' Stands in for the Infragistics WPF controls for this project: the XAML namespace URIs the screens use.
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://infragistics.com/DataPresenter", "Infragistics.Windows.DataPresenter")>
<Assembly: XmlnsDefinition("http://infragistics.com/Editors", "Infragistics.Windows.Editors")>
<Assembly: XmlnsDefinition("http://infragistics.com/Windows", "Infragistics.Windows.Controls")>
<Assembly: XmlnsDefinition("http://schemas.infragistics.com/xaml", "Infragistics.Controls.Charts")>
<Assembly: XmlnsDefinition("http://schemas.infragistics.com/xaml", "Infragistics.Controls")>
