''' <summary>Held by MessageUtility (objCVClsgenerateRequest); it carries no state or behaviour there.</summary>
Friend Class ClsGenerateRequest
End Class
