' Menu holds a name, an href and an ordered list of menu items, each built from either a URL and
' caption or a caption and a sub menu. Items can be walked in two ways: GetEnumerator hands out a
' fresh enumerator over the item collection with its own position, while Menu itself also acts as
' an enumerator whose single Index cursor is shared by every caller. That shared cursor must be
' Reset to -1 before a second pass. The three collection classes keep typed elements in
' CollectionBase's inner list.
Imports System.Collections

Namespace DHTMLMenu

    Public Class Menu
        Implements IEnumerator

        Private _Name As String = ""
        Private _Href As String = ""
        ''' <summary>
        ''' Created with the object, so MenuItems never returns Nothing and starts with zero items.
        ''' </summary>
        Private _MenuItems As New MenuItemCollection()

        Public ReadOnly Property MenuItems() As MenuItemCollection
            Get
                Return _MenuItems
            End Get
        End Property

        Public Sub New(ByVal Name As String)
            _Name = Name
        End Sub
        Public Sub New()
            _Name = "Untitled"
        End Sub

        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal Value As String)
                _Name = Value
            End Set
        End Property

        Public Property Href() As String
            Get
                Return _Href
            End Get
            Set(ByVal Value As String)
                _Href = Value
            End Set
        End Property

        ''' <summary>
        ''' Passes the two strings straight to MenuItem's constructor, whose parameter order is URL
        ''' then caption.
        ''' </summary>
        Public Sub AddMenuItem(ByVal URL As String, ByVal Caption As String)
            Me._MenuItems.Add(New MenuItem(URL, Caption))
        End Sub

        ''' <summary>
        ''' Uses the other MenuItem constructor overload, which takes a caption and a sub menu.
        ''' </summary>
        Public Sub AddSubMenu(ByVal Caption As String, ByVal SubMenu As SubMenu)
            Me._MenuItems.Add(New MenuItem(Caption, SubMenu))
        End Sub

        ''' <summary>
        ''' Returns an enumerator from the collection, separate from Menu's own cursor, so nested or
        ''' repeated loops over it do not disturb Index.
        ''' </summary>
        Public Function GetEnumerator() As System.Collections.IEnumerator
            Return _MenuItems.GetEnumerator()
        End Function

        ''' <summary>
        ''' The position used by Current, MoveNext and Reset, where -1 means before the first item.
        ''' </summary>
        Private _Index As Integer = -1
        ''' <summary>
        ''' Setting this moves the cursor directly, with no range check; Current then throws if the
        ''' value is outside 0 to Count - 1.
        ''' </summary>
        Public Property Index() As Integer
            Get
                Return _Index
            End Get
            Set(ByVal Value As Integer)
                _Index = Value
            End Set
        End Property

        Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                ' Reads the item at the cursor, which starts before the first item, so the first
                ' MoveNext reaches it. Before that, or with no items, the lookup throws.
                Return Me._MenuItems(_Index)
            End Get
        End Property

        ''' <summary>
        ''' Advances only while a next item exists. With 3 items the index goes -1 to 0 to 1 to 2;
        ''' the next call returns False and the index stays at 2.
        ''' </summary>
        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            If (_Index + 1) > (_MenuItems.Count - 1) Then Return False
            _Index = _Index + 1
            Return True
        End Function

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            _Index = -1
        End Sub

    End Class

    Public Class MenuItemCollection
        Inherits CollectionBase

        ''' <summary>
        ''' Returns the position the item was stored at, as given by the inner list's Add.
        ''' </summary>
        Public Function Add(ByVal MenuItem As MenuItem) As Integer
            Add = List.Add(MenuItem)
        End Function

        ''' <summary>
        ''' An index outside 0 to Count - 1 makes the inner list throw ArgumentOutOfRangeException.
        ''' </summary>
        Default Public Property Item(ByVal Index As Integer) As MenuItem
            Get
                Return List.Item(Index)
            End Get
            Set(ByVal Value As MenuItem)
                List.Item(Index) = Value
            End Set
        End Property

    End Class

    Public Class SubMenuCollection
        Inherits CollectionBase

        Public Function Add(ByVal SubMenu As SubMenu) As Integer
            Add = List.Add(SubMenu)
        End Function

        Default Public Property Item(ByVal Index As Integer) As SubMenu
            Get
                Return List.Item(Index)
            End Get
            Set(ByVal Value As SubMenu)
                List.Item(Index) = Value
            End Set
        End Property

    End Class

    Public Class MenuCollection
        Inherits CollectionBase

        Public Function Add(ByVal Menu As DHTMLMenu.Menu) As Integer
            Add = List.Add(Menu)
        End Function

        Default Public Property Item(ByVal Index As Integer) As DHTMLMenu.Menu
            Get
                Return List.Item(Index)
            End Get
            Set(ByVal Value As DHTMLMenu.Menu)
                List.Item(Index) = Value
            End Set
        End Property

    End Class

End Namespace
