' Stand-in for one member of the Visual Basic runtime under Mono, compiled into the program:
' GetObject. With no path it attaches through COM to an instance already running, and there is
' no COM under Mono, so the runtime always fails it. Here it makes an instance of the class whose
' ProgId is asked for, as the runtime's GetObject with an empty path does (the CAD stand-in's
' instances share one session).
Friend Module ActiveObjects

    Friend Function GetObject(Optional PathName As String = Nothing, Optional [Class] As String = Nothing) As Object
        Return Interaction.GetObject(If(PathName, ""), [Class])
    End Function
End Module
