' Linked into the test projects whose jobs read endpoints from their App.config.
Friend Module AppConfig
    ' Mono: System.Web, first used by a SOAP client, swaps in a configuration system that in a test domain (no entry
    ' assembly) reads machine.config alone; this puts the client one back, so App.config's endpoints are read.
    Friend Sub UseAppConfig()
        GetType(Configuration.ConfigurationManager).GetField("configSystem", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing,
            Activator.CreateInstance(GetType(Configuration.ConfigurationManager).Assembly.GetType("System.Configuration.ClientConfigurationSystem"), True))
    End Sub
End Module
