' Does the desktop gadget's part: creates the object by its COM name, then makes one call a line
' from standard input (a member of IComInterface and its arguments), prints what a function
' returns, and lets go of the object at the end of the input.
Module Program
    Sub Main()
        Dim wallpaper As Object = CreateObject("WallpaperGadget.Wallpaper")
        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing
            Dim words() As String = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length > 0 Then
                Dim result As Object = CallByName(wallpaper, words(0), CallType.Method, words.Skip(1).ToArray())
                If result IsNot Nothing Then Console.WriteLine(result)
            End If
            line = Console.ReadLine()
        Loop
        wallpaper.Terminate()
    End Sub
End Module
