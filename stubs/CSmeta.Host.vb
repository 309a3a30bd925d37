' STAND-IN for the estimating program that loads ToSmeta as a plug-in: its calculation engine,
' its normative base (ER/NR rate files) and its folders of additional parameters. It lets
' CheckER2001, UpdateER and UpdateDocProperties run outside that program.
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
    ''' The ER_2001 rate sections are in the host's normative base, which is not here: no entry.
    ''' </summary>
    Private Function GetER_ttu(NrspFile As String, Isn As String) As Object
        Return Nothing
    End Function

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
