' Does the ERP host's part and no more: from its working folder it loads
' components\MODGLUPDTRV_IXVOTIA.dll, creates MODGLUPDTRV_IXVOTIA.MAINCLASS, calls callform with the
' context string given on its command line and shows the form that comes back.
Module ExampleHost
    Sub Main(ByVal args() As String)
        Dim plugin As Reflection.Assembly = Reflection.Assembly.LoadFrom(IO.Path.Combine(Environment.CurrentDirectory, "components", "MODGLUPDTRV_IXVOTIA.dll"))
        Dim mainClass As Object = Activator.CreateInstance(plugin.GetType("MODGLUPDTRV_IXVOTIA.MAINCLASS"))
        Dim form As Object = mainClass.callform(args(0))
        form.ShowDialog()
    End Sub
End Module
