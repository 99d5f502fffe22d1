''' <summary>
''' Reads the add-in's strings from the embedded resources (LocalizedResources) in the culture the
''' resources are set to, or the user interface culture.
''' </summary>
Friend Module ResourceExternal

    ''' <summary>
    ''' The string of resource id. A bare number is a resource number: "40721" reads "R40721".
    ''' </summary>
    ''' <param name="id">Resource name, such as "R600", or resource number.</param>
    ''' <param name="defaultV">Returned when the resources hold no such string.</param>
    ''' <exception cref="System.Resources.MissingManifestResourceException">No such string and no defaultV.</exception>
    Friend Function LoadResString(ByVal id As String, Optional ByVal defaultV As String = Nothing) As String
        Return LoadResString(id, defaultV, LocalizedResources.Culture)
    End Function

    Friend Function LoadResString(ByVal id As String, ByVal defaultV As String, ByVal culture As Globalization.CultureInfo) As String
        Dim name As String = id
        If IsNumeric(id) Then name = "R" & id
        Dim value As String = LocalizedResources.Manager.GetString(name, culture)
        If value Is Nothing Then value = defaultV
        If value Is Nothing Then
            Throw New Resources.MissingManifestResourceException("Resource " & name & " not found.")
        End If
        Return value
    End Function

End Module
