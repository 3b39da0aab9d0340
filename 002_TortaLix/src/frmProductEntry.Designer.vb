Partial Class frmProductEntry
    Inherits System.Windows.Forms.Form

    ' Components
    Private pnlCard As Panel
    Private txtCode, txtBarcode, txtArabicName As TextBox
    Private txtPrice, txtPriceSmall, txtPriceMed, txtPriceLarge, txtPriceOther As TextBox
    Private WithEvents txtName As TextBox ' Trigger transliteration
    Private cmbCategory, cmbKOT As ComboBox
    Private WithEvents btnSave, btnClear, btnClose, btnSearchEdit, btnAddCategory As Button
    Private chkPromptNotes As CheckBox

End Class
