' The default styles of WatermarkTextBox and DateTimeUpDown are in Themes/Generic.xaml.
<Assembly: System.Windows.ThemeInfo(System.Windows.ResourceDictionaryLocation.None, System.Windows.ResourceDictionaryLocation.SourceAssembly)>
