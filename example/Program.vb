' Installs the barcode-fonts component into every Reporting Services instance in the registry,
' printing each step; with --fonts it adds the fonts too.
Module Program
    Sub Main(ByVal args As String())
        Dim oInstallManager As New RS_DLL_InstallManager
        AddHandler oInstallManager.StatusEvent, Sub(enmType, strMessage) Console.WriteLine(enmType.ToString() & ": " & strMessage)
        oInstallManager.InstallBarcodeDLL(args.Contains("--fonts"))
    End Sub
End Module
