' Reaches AlleDex's module, a Friend type, and its Private members through reflection.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module AlleDexModule
    ''' <summary>
    ''' Loaded by name once for the whole run; VistaTests starts this same assembly's Location as a
    ''' separate process.
    ''' </summary>
    Public ReadOnly Program As Reflection.Assembly = Reflection.Assembly.Load("AlleDex")
    Private ReadOnly mainModule As Type = Program.GetType("AlleDex.mainModule")

    Public Sub SetField(ByVal name As String, ByVal value As Object)
        ' GetField with default flags finds only public fields, and Nothing as the target reaches
        ' the shared module field.
        mainModule.GetField(name).SetValue(Nothing, value)
    End Sub

    Public Function GetField(ByVal name As String) As String
        ' The value is converted to String late, so this helper suits string fields only.
        Return mainModule.GetField(name).GetValue(Nothing)
    End Function

    Public Function CallMember(ByVal name As String, ParamArray args() As Object) As Object
        ' Static plus NonPublic lets Private module methods be called, but a name with overloads
        ' would be ambiguous.
        Return mainModule.GetMethod(name, Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic).Invoke(Nothing, args)
    End Function

    Public Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Public Sub WriteFile(ByVal file As String, Optional ByVal text As String = "x")
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        System.IO.File.WriteAllText(file, text)
    End Sub
End Module
