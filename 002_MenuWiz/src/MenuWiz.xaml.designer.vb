Partial Public Class MenuWiz
    Inherits System.Windows.Controls.Ribbon.RibbonWindow

    '''<summary>
    '''AppGrid Name field
    '''</summary>
    Friend WithEvents AppGrid As System.Windows.Controls.Grid

    '''<summary>
    '''mwribbon Name field
    '''</summary>
    Friend WithEvents mwribbon As System.Windows.Controls.Ribbon.Ribbon

    '''<summary>
    '''OpenIngredient Name field
    '''</summary>
    Friend WithEvents OpenIngredient As System.Windows.Controls.Ribbon.RibbonApplicationMenuItem

    '''<summary>
    '''OpenCategory Name field
    '''</summary>
    Friend WithEvents OpenCategory As System.Windows.Controls.Ribbon.RibbonApplicationMenuItem

    '''<summary>
    '''OpenStore Name field
    '''</summary>
    Friend WithEvents OpenStore As System.Windows.Controls.Ribbon.RibbonApplicationMenuItem

    '''<summary>
    '''OpenMeasurementUnit Name field
    '''</summary>
    Friend WithEvents OpenMeasurementUnit As System.Windows.Controls.Ribbon.RibbonApplicationMenuItem

    '''<summary>
    '''Home Name field
    '''</summary>
    Friend WithEvents Home As System.Windows.Controls.Ribbon.RibbonTab

    '''<summary>
    '''Cmd Name field
    '''</summary>
    Friend WithEvents Cmd As System.Windows.Controls.Ribbon.RibbonGroup

    '''<summary>
    '''Selections Name field
    '''</summary>
    Friend WithEvents Selections As System.Windows.Controls.Ribbon.RibbonGroup

    '''<summary>
    '''rmenu Name field
    '''</summary>
    Friend WithEvents rmenu As System.Windows.Controls.Ribbon.RibbonSplitButton

    '''<summary>
    '''rmenumenu Name field
    '''</summary>
    Friend WithEvents rmenumenu As System.Windows.Controls.Ribbon.RibbonSplitButton

    '''<summary>
    '''addnewmenu Name field
    '''</summary>
    Friend WithEvents addnewmenu As System.Windows.Controls.MenuItem

    '''<summary>
    '''menuitems Name field
    '''</summary>
    Friend WithEvents menuitems As System.Windows.Controls.Ribbon.RibbonGallery

    '''<summary>
    '''btemplateitemscat Name field
    '''</summary>
    Friend WithEvents btemplateitemscat As System.Windows.Controls.Ribbon.RibbonGalleryCategory

    '''<summary>
    '''menuprint Name field
    '''</summary>
    Friend WithEvents menuprint As System.Windows.Controls.MenuItem

    '''<summary>
    '''menudelete Name field
    '''</summary>
    Friend WithEvents menudelete As System.Windows.Controls.MenuItem

    '''<summary>
    '''rmenutemplate Name field
    '''</summary>
    Friend WithEvents rmenutemplate As System.Windows.Controls.Ribbon.RibbonSplitButton

    '''<summary>
    '''addtemplate Name field
    '''</summary>
    Friend WithEvents addtemplate As System.Windows.Controls.MenuItem

    '''<summary>
    '''templateitems Name field
    '''</summary>
    Friend WithEvents templateitems As System.Windows.Controls.Ribbon.RibbonGallery

    '''<summary>
    '''templateitemscat Name field
    '''</summary>
    Friend WithEvents templateitemscat As System.Windows.Controls.Ribbon.RibbonGalleryCategory

    '''<summary>
    '''delmenutemplate Name field
    '''</summary>
    Friend WithEvents delmenutemplate As System.Windows.Controls.MenuItem

    '''<summary>
    '''rslist Name field
    '''</summary>
    Friend WithEvents rslist As System.Windows.Controls.Ribbon.RibbonSplitButton

    '''<summary>
    '''addnewshoplist Name field
    '''</summary>
    Friend WithEvents addnewshoplist As System.Windows.Controls.MenuItem

    '''<summary>
    '''slistitems Name field
    '''</summary>
    Friend WithEvents slistitems As System.Windows.Controls.Ribbon.RibbonGallery

    '''<summary>
    '''slistitemscat Name field
    '''</summary>
    Friend WithEvents slistitemscat As System.Windows.Controls.Ribbon.RibbonGalleryCategory

    '''<summary>
    '''slprint Name field
    '''</summary>
    Friend WithEvents slprint As System.Windows.Controls.MenuItem

    '''<summary>
    '''sldelete Name field
    '''</summary>
    Friend WithEvents sldelete As System.Windows.Controls.MenuItem

    '''<summary>
    '''rcinstr Name field
    '''</summary>
    Friend WithEvents rcinstr As System.Windows.Controls.Ribbon.RibbonSplitButton

    '''<summary>
    '''createcookinstructions Name field
    '''</summary>
    Friend WithEvents createcookinstructions As System.Windows.Controls.MenuItem

    '''<summary>
    '''rcitems Name field
    '''</summary>
    Friend WithEvents rcitems As System.Windows.Controls.Ribbon.RibbonGallery

    '''<summary>
    '''rcitemscat Name field
    '''</summary>
    Friend WithEvents rcitemscat As System.Windows.Controls.Ribbon.RibbonGalleryCategory

    '''<summary>
    '''ciprint Name field
    '''</summary>
    Friend WithEvents ciprint As System.Windows.Controls.MenuItem

    '''<summary>
    '''cidelete Name field
    '''</summary>
    Friend WithEvents cidelete As System.Windows.Controls.MenuItem

    '''<summary>
    '''Recipegrp Name field
    '''</summary>
    Friend WithEvents Recipegrp As System.Windows.Controls.Ribbon.RibbonGroup

    '''<summary>
    '''noserved Name field
    '''</summary>
    Friend WithEvents noserved As System.Windows.Controls.Ribbon.RibbonComboBox

    '''<summary>
    '''noservgal Name field
    '''</summary>
    Friend WithEvents noservgal As System.Windows.Controls.Ribbon.RibbonGallery

    '''<summary>
    '''Help Name field
    '''</summary>
    Friend WithEvents Help As System.Windows.Controls.Ribbon.RibbonGroup

    '''<summary>
    '''symbols Name field
    '''</summary>
    Friend WithEvents symbols As System.Windows.Controls.Ribbon.RibbonComboBox

    '''<summary>
    '''symbgal Name field
    '''</summary>
    Friend WithEvents symbgal As System.Windows.Controls.Ribbon.RibbonGallery

    '''<summary>
    '''Maint Name field
    '''</summary>
    Friend WithEvents Maint As System.Windows.Controls.Ribbon.RibbonTab

    '''<summary>
    '''MaintCmd Name field
    '''</summary>
    Friend WithEvents MaintCmd As System.Windows.Controls.Ribbon.RibbonGroup

    '''<summary>
    '''mselections Name field
    '''</summary>
    Friend WithEvents mselections As System.Windows.Controls.Ribbon.RibbonGroup

    '''<summary>
    '''mingredient Name field
    '''</summary>
    Friend WithEvents mingredient As System.Windows.Controls.Ribbon.RibbonSplitButton

    '''<summary>
    '''mingredientitems Name field
    '''</summary>
    Friend WithEvents mingredientitems As System.Windows.Controls.Ribbon.RibbonGallery

    '''<summary>
    '''mingredientitemscat Name field
    '''</summary>
    Friend WithEvents mingredientitemscat As System.Windows.Controls.Ribbon.RibbonGalleryCategory

    '''<summary>
    '''mmeasure Name field
    '''</summary>
    Friend WithEvents mmeasure As System.Windows.Controls.Ribbon.RibbonSplitButton

    '''<summary>
    '''mmeasureitems Name field
    '''</summary>
    Friend WithEvents mmeasureitems As System.Windows.Controls.Ribbon.RibbonGallery

    '''<summary>
    '''mmeasureitemscat Name field
    '''</summary>
    Friend WithEvents mmeasureitemscat As System.Windows.Controls.Ribbon.RibbonGalleryCategory

    '''<summary>
    '''mstore Name field
    '''</summary>
    Friend WithEvents mstore As System.Windows.Controls.Ribbon.RibbonSplitButton

    '''<summary>
    '''mstoreitems Name field
    '''</summary>
    Friend WithEvents mstoreitems As System.Windows.Controls.Ribbon.RibbonGallery

    '''<summary>
    '''mstoreitemscat Name field
    '''</summary>
    Friend WithEvents mstoreitemscat As System.Windows.Controls.Ribbon.RibbonGalleryCategory

    '''<summary>
    '''Ingredients Name field
    '''</summary>
    Friend WithEvents Ingredients As System.Windows.Controls.Ribbon.RibbonGroup

    '''<summary>
    '''MaintMaint Name field
    '''</summary>
    Friend WithEvents MaintMaint As System.Windows.Controls.Ribbon.RibbonGroup

    '''<summary>
    '''MaintHelp Name field
    '''</summary>
    Friend WithEvents MaintHelp As System.Windows.Controls.Ribbon.RibbonGroup

    '''<summary>
    '''AppBodyGrid Name field
    '''</summary>
    Friend WithEvents AppBodyGrid As System.Windows.Controls.Grid

    '''<summary>
    '''maintrecipe Name field
    '''</summary>
    Friend WithEvents maintrecipe As System.Windows.Controls.Grid

    '''<summary>
    '''recipegrid Name field
    '''</summary>
    Friend WithEvents recipegrid As System.Windows.Controls.Grid

    '''<summary>
    '''heading Name field
    '''</summary>
    Friend WithEvents heading As System.Windows.Controls.Grid

    '''<summary>
    '''recipename Name field
    '''</summary>
    Friend WithEvents recipename As System.Windows.Controls.TextBox

    '''<summary>
    '''exgeneral Name field
    '''</summary>
    Friend WithEvents exgeneral As System.Windows.Controls.Expander

    '''<summary>
    '''general Name field
    '''</summary>
    Friend WithEvents general As System.Windows.Controls.Grid

    '''<summary>
    '''hardcopylocation Name field
    '''</summary>
    Friend WithEvents hardcopylocation As System.Windows.Controls.TextBox

    '''<summary>
    '''userinfo Name field
    '''</summary>
    Friend WithEvents userinfo As System.Windows.Controls.TextBox

    '''<summary>
    '''numberofpeople Name field
    '''</summary>
    Friend WithEvents numberofpeople As System.Windows.Controls.TextBox

    '''<summary>
    '''recipeimage Name field
    '''</summary>
    Friend WithEvents recipeimage As System.Windows.Controls.Image

    '''<summary>
    '''excategories Name field
    '''</summary>
    Friend WithEvents excategories As System.Windows.Controls.Expander

    '''<summary>
    '''tvcategories Name field
    '''</summary>
    Friend WithEvents tvcategories As System.Windows.Controls.TreeView

    '''<summary>
    '''rcategories Name field
    '''</summary>
    Friend WithEvents rcategories As System.Windows.Controls.ListBox

    '''<summary>
    '''exingredients Name field
    '''</summary>
    Friend WithEvents exingredients As System.Windows.Controls.Expander

    '''<summary>
    '''ingrgrid Name field
    '''</summary>
    Friend WithEvents ingrgrid As System.Windows.Controls.DataGrid

    '''<summary>
    '''exmethods Name field
    '''</summary>
    Friend WithEvents exmethods As System.Windows.Controls.Expander

    '''<summary>
    '''methods Name field
    '''</summary>
    Friend WithEvents methods As System.Windows.Controls.DataGrid

    '''<summary>
    '''addmethodbefore Name field
    '''</summary>
    Friend WithEvents addmethodbefore As System.Windows.Controls.MenuItem

    '''<summary>
    '''addmethodafter Name field
    '''</summary>
    Friend WithEvents addmethodafter As System.Windows.Controls.MenuItem

    '''<summary>
    '''deletemethod Name field
    '''</summary>
    Friend WithEvents deletemethod As System.Windows.Controls.MenuItem

    '''<summary>
    '''mainttemplate Name field
    '''</summary>
    Friend WithEvents mainttemplate As System.Windows.Controls.StackPanel

    '''<summary>
    '''templatename Name field
    '''</summary>
    Friend WithEvents templatename As System.Windows.Controls.TextBox

    '''<summary>
    '''menudays Name field
    '''</summary>
    Friend WithEvents menudays As System.Windows.Controls.TextBox

    '''<summary>
    '''mealtemplates Name field
    '''</summary>
    Friend WithEvents mealtemplates As System.Windows.Controls.StackPanel

    '''<summary>
    '''templatelb Name field
    '''</summary>
    Friend WithEvents templatelb As System.Windows.Controls.ListBox

    '''<summary>
    '''ContextMenu2 Name field
    '''</summary>
    Friend WithEvents ContextMenu2 As System.Windows.Controls.ContextMenu

    '''<summary>
    '''addmealtype Name field
    '''</summary>
    Friend WithEvents addmealtype As System.Windows.Controls.MenuItem

    '''<summary>
    '''mbreakfast Name field
    '''</summary>
    Friend WithEvents mbreakfast As System.Windows.Controls.MenuItem

    '''<summary>
    '''mlunch Name field
    '''</summary>
    Friend WithEvents mlunch As System.Windows.Controls.MenuItem

    '''<summary>
    '''mdinner Name field
    '''</summary>
    Friend WithEvents mdinner As System.Windows.Controls.MenuItem

    '''<summary>
    '''mmorningtea Name field
    '''</summary>
    Friend WithEvents mmorningtea As System.Windows.Controls.MenuItem

    '''<summary>
    '''mafternooncoffee Name field
    '''</summary>
    Friend WithEvents mafternooncoffee As System.Windows.Controls.MenuItem

    '''<summary>
    '''msupper Name field
    '''</summary>
    Friend WithEvents msupper As System.Windows.Controls.MenuItem

    '''<summary>
    '''deletedaymeals Name field
    '''</summary>
    Friend WithEvents deletedaymeals As System.Windows.Controls.MenuItem

    '''<summary>
    '''deletemealitems Name field
    '''</summary>
    Friend WithEvents deletemealitems As System.Windows.Controls.MenuItem

    '''<summary>
    '''addaftermeal Name field
    '''</summary>
    Friend WithEvents addaftermeal As System.Windows.Controls.MenuItem

    '''<summary>
    '''renamemeal Name field
    '''</summary>
    Friend WithEvents renamemeal As System.Windows.Controls.MenuItem

    '''<summary>
    '''rbreakfast Name field
    '''</summary>
    Friend WithEvents rbreakfast As System.Windows.Controls.MenuItem

    '''<summary>
    '''rlunch Name field
    '''</summary>
    Friend WithEvents rlunch As System.Windows.Controls.MenuItem

    '''<summary>
    '''rdinner Name field
    '''</summary>
    Friend WithEvents rdinner As System.Windows.Controls.MenuItem

    '''<summary>
    '''rmorningtea Name field
    '''</summary>
    Friend WithEvents rmorningtea As System.Windows.Controls.MenuItem

    '''<summary>
    '''rafternooncoffee Name field
    '''</summary>
    Friend WithEvents rafternooncoffee As System.Windows.Controls.MenuItem

    '''<summary>
    '''rsupper Name field
    '''</summary>
    Friend WithEvents rsupper As System.Windows.Controls.MenuItem

    '''<summary>
    '''deletemeal Name field
    '''</summary>
    Friend WithEvents deletemeal As System.Windows.Controls.MenuItem

    '''<summary>
    '''replaceitem Name field
    '''</summary>
    Friend WithEvents replaceitem As System.Windows.Controls.MenuItem

    '''<summary>
    '''addafteritem Name field
    '''</summary>
    Friend WithEvents addafteritem As System.Windows.Controls.MenuItem

    '''<summary>
    '''deleteitem Name field
    '''</summary>
    Friend WithEvents deleteitem As System.Windows.Controls.MenuItem

    '''<summary>
    '''mealtypes Name field
    '''</summary>
    Friend WithEvents mealtypes As System.Windows.Controls.StackPanel

    '''<summary>
    '''mealtypegrid Name field
    '''</summary>
    Friend WithEvents mealtypegrid As System.Windows.Controls.DataGrid

    '''<summary>
    '''displaytemplates Name field
    '''</summary>
    Friend WithEvents displaytemplates As System.Windows.Controls.Button

    '''<summary>
    '''maintmenu Name field
    '''</summary>
    Friend WithEvents maintmenu As System.Windows.Controls.StackPanel

    '''<summary>
    '''menutemplateused Name field
    '''</summary>
    Friend WithEvents menutemplateused As System.Windows.Controls.ComboBox

    '''<summary>
    '''menuname Name field
    '''</summary>
    Friend WithEvents menuname As System.Windows.Controls.TextBox

    '''<summary>
    '''numberofdays Name field
    '''</summary>
    Friend WithEvents numberofdays As System.Windows.Controls.TextBox

    '''<summary>
    '''mnumberofpeople Name field
    '''</summary>
    Friend WithEvents mnumberofpeople As System.Windows.Controls.TextBox

    '''<summary>
    '''mstartdate Name field
    '''</summary>
    Friend WithEvents mstartdate As System.Windows.Controls.TextBox

    '''<summary>
    '''buildmenu Name field
    '''</summary>
    Friend WithEvents buildmenu As System.Windows.Controls.Button

    '''<summary>
    '''mmenugb Name field
    '''</summary>
    Friend WithEvents mmenugb As System.Windows.Controls.StackPanel

    '''<summary>
    '''menulb Name field
    '''</summary>
    Friend WithEvents menulb As System.Windows.Controls.ListBox

    '''<summary>
    '''caddmealtype Name field
    '''</summary>
    Friend WithEvents caddmealtype As System.Windows.Controls.MenuItem

    '''<summary>
    '''cbreakfast Name field
    '''</summary>
    Friend WithEvents cbreakfast As System.Windows.Controls.MenuItem

    '''<summary>
    '''clunch Name field
    '''</summary>
    Friend WithEvents clunch As System.Windows.Controls.MenuItem

    '''<summary>
    '''cdinner Name field
    '''</summary>
    Friend WithEvents cdinner As System.Windows.Controls.MenuItem

    '''<summary>
    '''cmorningtea Name field
    '''</summary>
    Friend WithEvents cmorningtea As System.Windows.Controls.MenuItem

    '''<summary>
    '''cafternooncoffee Name field
    '''</summary>
    Friend WithEvents cafternooncoffee As System.Windows.Controls.MenuItem

    '''<summary>
    '''csupper Name field
    '''</summary>
    Friend WithEvents csupper As System.Windows.Controls.MenuItem

    '''<summary>
    '''crenamemealtype Name field
    '''</summary>
    Friend WithEvents crenamemealtype As System.Windows.Controls.MenuItem

    '''<summary>
    '''dbreakfast Name field
    '''</summary>
    Friend WithEvents dbreakfast As System.Windows.Controls.MenuItem

    '''<summary>
    '''dlunch Name field
    '''</summary>
    Friend WithEvents dlunch As System.Windows.Controls.MenuItem

    '''<summary>
    '''ddinner Name field
    '''</summary>
    Friend WithEvents ddinner As System.Windows.Controls.MenuItem

    '''<summary>
    '''dmorningtea Name field
    '''</summary>
    Friend WithEvents dmorningtea As System.Windows.Controls.MenuItem

    '''<summary>
    '''dafternooncoffee Name field
    '''</summary>
    Friend WithEvents dafternooncoffee As System.Windows.Controls.MenuItem

    '''<summary>
    '''dsupper Name field
    '''</summary>
    Friend WithEvents dsupper As System.Windows.Controls.MenuItem

    '''<summary>
    '''cdeletemealtype Name field
    '''</summary>
    Friend WithEvents cdeletemealtype As System.Windows.Controls.MenuItem

    '''<summary>
    '''creplacerecipe Name field
    '''</summary>
    Friend WithEvents creplacerecipe As System.Windows.Controls.MenuItem

    '''<summary>
    '''creplacefromsource Name field
    '''</summary>
    Friend WithEvents creplacefromsource As System.Windows.Controls.MenuItem

    '''<summary>
    '''caddrecipe Name field
    '''</summary>
    Friend WithEvents caddrecipe As System.Windows.Controls.MenuItem

    '''<summary>
    '''cdeleterecipe Name field
    '''</summary>
    Friend WithEvents cdeleterecipe As System.Windows.Controls.MenuItem

    '''<summary>
    '''cmethods Name field
    '''</summary>
    Friend WithEvents cmethods As System.Windows.Controls.MenuItem

    '''<summary>
    '''cdisplayrecipe Name field
    '''</summary>
    Friend WithEvents cdisplayrecipe As System.Windows.Controls.MenuItem

    '''<summary>
    '''maintslist Name field
    '''</summary>
    Friend WithEvents maintslist As System.Windows.Controls.StackPanel

    '''<summary>
    '''slistname Name field
    '''</summary>
    Friend WithEvents slistname As System.Windows.Controls.TextBox

    '''<summary>
    '''slistdate Name field
    '''</summary>
    Friend WithEvents slistdate As System.Windows.Controls.TextBox

    '''<summary>
    '''slmenusourcesp1 Name field
    '''</summary>
    Friend WithEvents slmenusourcesp1 As System.Windows.Controls.StackPanel

    '''<summary>
    '''slmenusource Name field
    '''</summary>
    Friend WithEvents slmenusource As System.Windows.Controls.ComboBox

    '''<summary>
    '''slgetmenu Name field
    '''</summary>
    Friend WithEvents slgetmenu As System.Windows.Controls.Button

    '''<summary>
    '''slshop Name field
    '''</summary>
    Friend WithEvents slshop As System.Windows.Controls.ComboBox

    '''<summary>
    '''sladdlabel Name field
    '''</summary>
    Friend WithEvents sladdlabel As System.Windows.Controls.Label

    '''<summary>
    '''sladdregulars Name field
    '''</summary>
    Friend WithEvents sladdregulars As System.Windows.Controls.Button

    '''<summary>
    '''slitemgrid Name field
    '''</summary>
    Friend WithEvents slitemgrid As System.Windows.Controls.DataGrid

    '''<summary>
    '''slpopup Name field
    '''</summary>
    Friend WithEvents slpopup As System.Windows.Controls.Primitives.Popup

    '''<summary>
    '''slingredients Name field
    '''</summary>
    Friend WithEvents slingredients As System.Windows.Controls.ListBox

    '''<summary>
    '''slmanualaddition Name field
    '''</summary>
    Friend WithEvents slmanualaddition As System.Windows.Controls.GroupBox

    '''<summary>
    '''slmansp Name field
    '''</summary>
    Friend WithEvents slmansp As System.Windows.Controls.StackPanel

    '''<summary>
    '''slmanin Name field
    '''</summary>
    Friend WithEvents slmanin As mwControlsLib.IPicker

    '''<summary>
    '''slmanualqty Name field
    '''</summary>
    Friend WithEvents slmanualqty As System.Windows.Controls.TextBox

    '''<summary>
    '''slmanualbrand Name field
    '''</summary>
    Friend WithEvents slmanualbrand As System.Windows.Controls.TextBox

    '''<summary>
    '''sladdmanual Name field
    '''</summary>
    Friend WithEvents sladdmanual As System.Windows.Controls.Button

    '''<summary>
    '''messages Name field
    '''</summary>
    Friend WithEvents messages As System.Windows.Controls.TextBox

End Class
