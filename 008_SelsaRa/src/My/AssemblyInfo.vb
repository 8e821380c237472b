' Control styles are in Themes/Generic.xaml of this assembly; there are no per-theme dictionaries.
<Assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)>
