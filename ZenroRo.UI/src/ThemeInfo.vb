' The default styles of DotMatrix are in Themes/Generic.xaml of this assembly.
<Assembly: System.Windows.ThemeInfo(System.Windows.ResourceDictionaryLocation.None, System.Windows.ResourceDictionaryLocation.SourceAssembly)>
