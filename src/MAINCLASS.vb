''' <summary>
''' The plug-in's entry point: the host creates it and shows the form that callform returns.
''' </summary>
Public Class MAINCLASS
    Public Function callform(ByVal s_formtag As String) As Form
        Para2Var(s_formtag)
        InitSetup()
        ' Resolves <RootNamespace>.<formname> ignoring case, and throws if no such form exists.
        Dim formType As Type = GetType(MAINCLASS).Assembly.GetType(GetType(MAINCLASS).Namespace & "." & sFormname, True, True)
        Return CType(Activator.CreateInstance(formType), Form)
    End Function
End Class
