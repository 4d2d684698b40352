''' <summary>
''' Delegate To handle Value Changes on the Text
''' </summary>
Public Delegate Sub ValueChangedEventHandler(sender As Object, e As DoubleValueChangedEventArgs)
