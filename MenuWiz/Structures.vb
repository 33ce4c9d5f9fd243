' Declares the shared enums and FunctionStruct, which pairs a type code and a name with a
' no-argument Boolean delegate. It also declares contextmenuentry, the element type of the
' context-menu tables.
Imports System.Windows.Controls
Imports System.Windows


Public Module Structures
  
  Public Enum currentcopy
    none = 0
    template = 1
    menu = 2
    End Enum
  
   Public Enum selectplurals
    no = 0
    yes = 1
    End Enum
  
  ''' <summary>
  ''' These values run opposite to selectplurals and noningrstruct: yes is 0 here, so converting an
  ''' integer between these enums flips its meaning.
  ''' </summary>
  Public Enum selectnoningredients
    yes = 0
    no = 1
    End Enum
  
    Public Enum noningrstruct
    no = 0
    yes = 1
    End Enum
  
   Public Enum insert
    insert = 0
    update = 1
    End Enum
  
   Public Enum functiontype
    fnew = 0
    fopen = 1
    fdelete = 2
    fsave = 3
    fclose = 4
    fimage = 5
    fprint = 6
    End Enum

  Public Enum menusourcenum
    menu = 0
    nomenu = 1
  End Enum

  Public Enum addoption
    replace = 0
    before = 1
    after = 2
    atend = 3
    delete = 4
  End Enum

  Public Enum itmtype
    recipe = 0
    category = 1
  End Enum

  Public Structure FunctionStruct
    Dim ftype As Integer
    Dim fname As String
    Dim faddr As noargfunc
  End Structure

  Public Class contextmenuentry
    Public Property entrytype As Integer
    Public Property entryname As String
  End Class

  Public Delegate Function noargfunc() As Boolean

End Module
