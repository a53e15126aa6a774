Namespace My.Resources
    ''' <summary>
    ''' The project's embedded resources: Newtonsoft_Json is the Json.NET assembly that the window's
    ''' AssemblyResolve handler loads when CalsaRex.exe runs without it beside.
    ''' </summary>
    Friend Module Resources
        Friend ReadOnly Property Newtonsoft_Json As Byte()
            Get
                Using stream = GetType(Resources).Assembly.GetManifestResourceStream("Newtonsoft_Json"), copy As New IO.MemoryStream
                    stream.CopyTo(copy)
                    Return copy.ToArray
                End Using
            End Get
        End Property
    End Module
End Namespace
