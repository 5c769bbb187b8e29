' Each class inherits exactly one WPF control and declares no members, so it behaves just like its
' base control. CListBoxScrolling builds on CListBox to add automatic scrolling.
Imports System.Windows.Controls

Public Class CButton
    Inherits Button
End Class

Public Class CCalendar
    Inherits Calendar
End Class

Public Class CCheckBox
    Inherits CheckBox
End Class

Public Class CComboBox
    Inherits ComboBox
End Class

Public Class CDatePicker
    Inherits DatePicker
End Class

Public Class CExpander
    Inherits Expander
End Class

Public Class CImage
    Inherits Image
End Class

Public Class CListBox
    Inherits ListBox
End Class

Public Class CListView
    Inherits ListView
End Class

Public Class CTabControl
    Inherits TabControl
End Class

Public Class CTabItem
    Inherits TabItem
End Class

Public Class CTextBlock
    Inherits TextBlock
End Class

Public Class CTextBox
    Inherits TextBox
End Class

Public Class CTreeView
    Inherits TreeView
End Class
