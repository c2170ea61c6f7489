Imports System.Reflection
Imports System.Reflection.Emit

''' <summary>
''' Test stand-in, not product code: Mono has no WPF, but the settings class (My.Settings) declares
''' properties of WPF's System.Windows.Media.Color, and Mono's settings base reflects over every
''' property type when the class is created. When PresentationCore cannot be loaded, this hands
''' the runtime an empty assembly of that name holding only an empty Color structure, so the
''' settings class can be built and its string settings used. No Color value is ever read.
''' </summary>
Friend Module WpfTypesForSettings

    Friend Sub Install()
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolvePresentationCore
    End Sub

    Private Function ResolvePresentationCore(ByVal sender As Object, ByVal e As ResolveEventArgs) As Assembly
        If New AssemblyName(e.Name).Name <> "PresentationCore" Then Return Nothing
        Dim objAssembly = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName("PresentationCore"), AssemblyBuilderAccess.Run)
        Dim objModule = objAssembly.DefineDynamicModule("PresentationCore")
        objModule.DefineType("System.Windows.Media.Color", TypeAttributes.Public Or TypeAttributes.Sealed Or TypeAttributes.SequentialLayout, GetType(ValueType)).CreateType()
        Return objAssembly
    End Function

End Module
