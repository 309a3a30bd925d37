' STAND-IN for the estimating program that loads ToSmeta as a plug-in: its calculation engine,
' its normative base (ER/NR rate files; ER_2001.xml beside this file) and its folders of
' additional parameters. It lets CheckER2001, UpdateER and UpdateDocProperties run outside that program.
Partial Public Class CSmeta

    ''' <summary>
    ''' Host context: c.ns is the normative base of the host.
    ''' </summary>
    Friend ReadOnly c As New HostContext

    Friend Class HostContext
        Public ReadOnly ns As New NormativeBase
    End Class

    Friend Class NormativeBase
        ''' <summary>
        ''' A source file is valid when it is there.
        ''' </summary>
        Public Function IsV(FileName As String) As Boolean
            Return File.Exists(FileName)
        End Function
    End Class

    ''' <summary>
    ''' The host recalculates the estimate; here it is already calculated.
    ''' </summary>
    Private Sub Pre_Calculate()
    End Sub

    ''' <summary>
    ''' Entry Isn of the rate file NrspFile, found under the program folder (the stand-in's own
    ''' ER_2001.xml): its section Isn_Razd. No file or no entry: Nothing.
    ''' </summary>
    Private Function GetER_ttu(NrspFile As String, Isn As String) As Object
        Dim f = Directory.EnumerateFiles(AppContext.BaseDirectory, Path.GetFileName(NrspFile), SearchOption.AllDirectories).FirstOrDefault()
        If f Is Nothing Then Return Nothing
        Dim Ttu = XDocument.Load(f).Root.Elements().FirstOrDefault(Function(x) x.@Isn = Isn)
        If Ttu Is Nothing Then Return Nothing
        Return New ER_ttu With {.Isn_Razd = Ttu.@Isn_Razd}
    End Function

    Friend Class ER_ttu
        Public Property Isn_Razd As String
        Public ReadOnly Property TtuList As New TtuList
    End Class

    Friend Class TtuList
        ''' <summary>
        ''' The host recalculates the regional prices of the section's rates; here they stay.
        ''' </summary>
        Public Sub CalculateRegional()
        End Sub
    End Class

    ''' <summary>
    ''' The host sets overhead and profit rates from its normative base, which is not here.
    ''' </summary>
    Private Sub GetNSMR(NrspFile As String, Koeff As String)
    End Sub

    ''' <summary>
    ''' Reads every file Name found in the program folder and its subfolders.
    ''' </summary>
    Private Sub ReadAdditionalParam(Name As String, Sources As List(Of CSourceFile))
        For Each f In Directory.EnumerateFiles(AppContext.BaseDirectory, Name, SearchOption.AllDirectories)
            Sources.Add(New CSourceFile With {.FileName = f, .DocumentElement = XDocument.Load(f).Root})
        Next
    End Sub
End Class
