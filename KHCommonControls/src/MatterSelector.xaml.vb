''' <summary>
''' Code-behind for the case selector layout in MatterSelector.xaml.
''' </summary>
Public Class MatterSelector

End Class
