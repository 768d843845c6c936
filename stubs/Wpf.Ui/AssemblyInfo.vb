' Ersatz für die Assembly-Attribute von WPF-UI: Der XAML-Namensraum
' http://schemas.lepo.co/wpfui/2022/xaml fasst die Namensräume des Ersatzes zusammen.
Imports System.Windows.Markup

<Assembly: XmlnsPrefix("http://schemas.lepo.co/wpfui/2022/xaml", "ui")>
<Assembly: XmlnsDefinition("http://schemas.lepo.co/wpfui/2022/xaml", "Wpf.Ui.Controls")>
<Assembly: XmlnsDefinition("http://schemas.lepo.co/wpfui/2022/xaml", "Wpf.Ui.Markup")>
