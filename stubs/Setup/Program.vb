' Stand-in for Miridor's setup program: it records that it ran in setup.log beside itself.
Module Program
    Sub Main()
        Dim folder As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
        IO.File.AppendAllText(IO.Path.Combine(folder, "setup.log"), String.Format("setup ran {0:s}{1}", DateTime.Now, Environment.NewLine))
    End Sub
End Module
