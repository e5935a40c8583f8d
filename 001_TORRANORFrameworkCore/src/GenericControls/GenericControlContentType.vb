Namespace GenericControls
	''' <summary>
	''' Typ für den Inhalt des GenericControls
	''' </summary>
	''' <remarks></remarks>
	Public Enum GenericControlContentType
        ''' <summary>
        ''' Values are explicit, so members can be reordered without changing their numbers.
        ''' </summary>
        TextBlock = 0
        TextBox = 1
        ComboBox = 2
        CheckBox = 3
        RadioButton = 4
        RichTextBox = 5
        DatePicker = 6
        PasswordBox = 7
    End Enum

End Namespace
