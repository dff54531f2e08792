''' <summary>
''' Example start, in place of the main program that these dialogs are made for: opens
''' frmSelLoops for a recipe ("Recipe NAME") or a run ("Batch NAME"), or frmAsgnEq for a recipe
''' ("AsgnEq NAME").
''' </summary>
Module Example
    Sub Main(ByVal Args As String())
        If Args.Length < 2 Then
            Console.Error.WriteLine("usage: SelLoops.exe Recipe|Batch|AsgnEq NAME")
            Environment.Exit(2)
        End If
        Application.EnableVisualStyles()
        If Args(0) = "AsgnEq" Then
            Application.Run(New frmAsgnEq(Args(1), "Recipe", Nothing))
        Else
            Application.Run(New frmSelLoops(Args(1), Args(0)))
        End If
    End Sub
End Module
