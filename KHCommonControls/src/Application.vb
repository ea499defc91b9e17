Imports System.Windows

''' <summary>
''' Partial with the designer file that supplies the Info property.
''' </summary>
Class Application

End Class
