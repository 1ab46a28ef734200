' Example: calls each operation of the UberWebApi client, against its default Url or the Url given
' on the command line, and prints each answer.
Imports System.Threading
Imports ubereat_api.UberEatWebApi

Module Program
    Sub Main(args As String())
        Dim api As New UberWebApi()
        If args.Length > 0 Then api.Url = args(0)
        Console.WriteLine("Url: " & api.Url)
        Console.WriteLine("HelloWorld: " & api.HelloWorld())
        Console.WriteLine("update_menu: " & api.update_menu("store1", "{""items"":[{""name"":""noodles"",""price"":120}]}"))
        Console.WriteLine("get_store_menu: " & api.get_store_menu("store1"))

        Dim done As New ManualResetEvent(False)
        AddHandler api.get_store_menuCompleted,
            Sub(sender, e)
                Console.WriteLine("get_store_menuAsync: " & If(e.Error Is Nothing, e.Result, "error " & e.Error.Message))
                done.Set()
            End Sub
        api.get_store_menuAsync("store1")
        done.WaitOne()
    End Sub
End Module
