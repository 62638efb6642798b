Imports System.IO
Imports System.Xml.Serialization

Public Module Program

    ''' <summary>
    ''' Both are shared by every module. LoadConfig fills them, and it must run before any export
    ''' reads them.
    ''' </summary>
    Public gConfig As Config
    Public gCxString As String

    ''' <summary>
    ''' Full export with no argument, cards changed since yesterday with the argument "contacts".
    ''' </summary>
    Public Sub Main(args As String())
        LoadConfig()
        Dim result As String = ""
        Dim ok As Boolean
        ' Only an exact, case-sensitive first argument "contacts" chooses the contacts export; any
        ' other argument runs the full export.
        If args.Length > 0 AndAlso args(0) = "contacts" Then
            ok = SplioGenerate.StartContactGeneration(result)
        Else
            ok = SplioGenerate.StartGeneration(result)
        End If
        Console.WriteLine(result)
        Environment.ExitCode = If(ok, 0, 1)
    End Sub

    Public Sub LoadConfig()
        ' Settings.xml is looked up beside the program's assembly, not in the working directory.
        ' If the file is missing, the reader throws and Main stops.
        Using sr As New StreamReader(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Settings.xml"))
            gConfig = CType(New XmlSerializer(GetType(Config)).Deserialize(sr), Config)
        End Using
        gCxString = gConfig.ConnectionString
    End Sub

End Module
