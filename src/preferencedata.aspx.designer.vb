Partial Public Class PromiseData_PreferenceData
End Class
