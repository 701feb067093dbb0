' The default style of DateTimeUpDown is in Themes/Generic.xaml.
<Assembly: System.Windows.ThemeInfo(System.Windows.ResourceDictionaryLocation.None, System.Windows.ResourceDictionaryLocation.SourceAssembly)>
