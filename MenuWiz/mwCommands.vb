' Creates the application's WPF routed commands once, in a shared constructor, and exposes them
' through shared read-only properties. Every command source and every CommandBinding that names a
' given command gets the same RoutedUICommand instance. A command holds no handler of its own; it
' only does work where some element on its route has a CommandBinding for it.
Imports System.Windows.Input
Public Class mwCommands
  ''' <summary>
  ''' These fields are Nothing until the shared constructor runs. The runtime runs it before the
  ''' first access to any shared member, and it assigns all eighteen fields, so the properties below
  ''' never return Nothing.
  ''' </summary>
  Private Shared recipedisplay As RoutedUICommand
  Private Shared recipefind As RoutedUICommand
  Private Shared recipeexport As RoutedUICommand
  Private Shared recipeimport As RoutedUICommand
  Private Shared itemsave As RoutedUICommand
  Private Shared itemclose As RoutedUICommand
  Private Shared itemimage As RoutedUICommand
  Private Shared itemhelp As RoutedUICommand
  Private Shared ingredientopen As RoutedUICommand
  Private Shared ingredientmove As RoutedUICommand
  Private Shared ingredientoptions As RoutedUICommand
  Private Shared categoryopen As RoutedUICommand
  Private Shared measurementunitopen As RoutedUICommand
  Private Shared storeopen As RoutedUICommand
  Private Shared recipebulk As RoutedUICommand
  Private Shared settingsopen As RoutedUICommand
  Private Shared translateopen As RoutedUICommand
  Private Shared repingopen As RoutedUICommand

  Shared Sub New()
    ' The arguments are display text, command name, owner type and optional input gestures. Ctrl+S
    ' raises SaveItem, and Ctrl+E raises CloseItem, along the focused element's route.
    itemsave = New RoutedUICommand("SaveItem", "SaveItem", GetType(mwCommands), New InputGestureCollection({New KeyGesture(Key.S, ModifierKeys.Control)}))
    itemclose = New RoutedUICommand("CloseItem", "CloseItem", GetType(mwCommands), New InputGestureCollection({New KeyGesture(Key.E, ModifierKeys.Control)}))
    ' ImageItem has no gesture, so, like the commands after HelpItem, it is raised only by a
    ' command source such as a button or menu item, or by code.
    itemimage = New RoutedUICommand("ImageItem", "ImageItem", GetType(mwCommands))
    itemhelp = New RoutedUICommand("HelpItem", "HelpItem", GetType(mwCommands), New InputGestureCollection({New KeyGesture(Key.F1)}))

    recipedisplay = New RoutedUICommand("DisplayRecipe", "DisplayRecipe", GetType(mwCommands))
    recipeexport = New RoutedUICommand("ExportRecipe", "ExportRecipe", GetType(mwCommands))
    recipeimport = New RoutedUICommand("ImportRecipe", "ImportRecipe", GetType(mwCommands))
    recipefind = New RoutedUICommand("FindRecipe", "FindRecipe", GetType(mwCommands))

    ingredientopen = New RoutedUICommand("Openingredient", "Openingredient", GetType(mwCommands))
    ' Text and name differ here: Text is MoveIngredients but Name is OpenIngredients, and a lookup
    ' by name must use the second.
    ingredientmove = New RoutedUICommand("MoveIngredients", "OpenIngredients", GetType(mwCommands))
    ingredientoptions = New RoutedUICommand("OptionsIngredients", "OptionsIngredients", GetType(mwCommands))
    categoryopen = New RoutedUICommand("OpenCategory", "OpenCategory", GetType(mwCommands))
    measurementunitopen = New RoutedUICommand("OpenMeasurementUnit", "OpenMeasurementUnit", GetType(mwCommands))
    storeopen = New RoutedUICommand("OpenStore", "OpenStore", GetType(mwCommands))
    recipebulk = New RoutedUICommand("BulkRecipe", "BulkRecipe", GetType(mwCommands))
    settingsopen = New RoutedUICommand("OpenSettings", "OpenSettings", GetType(mwCommands))
    translateopen = New RoutedUICommand("OpenTranslate", "OpenTranslate", GetType(mwCommands))
    ' Text is OpenReIng but Name is OpenRepIng, which matches the property name rather than the
    ' text.
    repingopen = New RoutedUICommand("OpenReIng", "OpenRepIng", GetType(mwCommands))
  End Sub


  ''' <summary>
  ''' Each property is a plain getter over a field set once in the shared constructor; with no
  ''' setter, callers cannot replace a command instance.
  ''' </summary>
  Public Shared ReadOnly Property DisplayRecipe() As RoutedUICommand
    Get
      Return recipedisplay
    End Get
  End Property

  Public Shared ReadOnly Property ExportRecipe() As RoutedUICommand
    Get
      Return recipeexport
    End Get
  End Property

  Public Shared ReadOnly Property ImportRecipe() As RoutedUICommand
    Get
      Return recipeimport
    End Get
  End Property

  Public Shared ReadOnly Property FindRecipe() As RoutedUICommand
    Get
      Return recipefind
    End Get
  End Property

  Public Shared ReadOnly Property SaveItem() As RoutedUICommand
    Get
      Return itemsave
    End Get
  End Property

  Public Shared ReadOnly Property CloseItem() As RoutedUICommand
    Get
      Return itemclose
    End Get
  End Property

  Public Shared ReadOnly Property ImageItem() As RoutedUICommand
    Get
      Return itemimage
    End Get
  End Property

  Public Shared ReadOnly Property HelpItem() As RoutedUICommand
    Get
      Return itemhelp
    End Get
  End Property

  Public Shared ReadOnly Property OpenIngredient() As RoutedUICommand
    Get
      Return ingredientopen
    End Get
  End Property

  Public Shared ReadOnly Property MoveIngredients() As RoutedUICommand
    Get
      Return ingredientmove
    End Get
  End Property

  Public Shared ReadOnly Property OptionsIngredients() As RoutedUICommand
    Get
      Return ingredientoptions
    End Get
  End Property

  Public Shared ReadOnly Property OpenCategory() As RoutedUICommand
    Get
      Return categoryopen
    End Get
  End Property

  Public Shared ReadOnly Property OpenMeasurementUnit() As RoutedUICommand
    Get
      Return measurementunitopen
    End Get
  End Property

  Public Shared ReadOnly Property OpenStore() As RoutedUICommand
    Get
      Return storeopen
    End Get
  End Property

  Public Shared ReadOnly Property BulkRecipe() As RoutedUICommand
    Get
      Return recipebulk
    End Get
  End Property

  Public Shared ReadOnly Property OpenSettings() As RoutedUICommand
    Get
      Return settingsopen
    End Get
  End Property

  Public Shared ReadOnly Property OpenTranslate() As RoutedUICommand
    Get
      Return translateopen
    End Get
  End Property

  ''' <summary>
  ''' Adding a command needs three things: a field, a construction line in the shared constructor,
  ''' and a property like this one.
  ''' </summary>
  Public Shared ReadOnly Property OpenRepIng() As RoutedUICommand
    Get
      Return repingopen
    End Get
  End Property


End Class
