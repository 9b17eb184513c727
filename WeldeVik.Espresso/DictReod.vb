''' <summary>Ids of the record-edit messages (EspressoForm.EditorValueChange); EspressoForm.GetDictMsg gives their placeholders.</summary>
Friend Enum DictReod
    wrnerexprdel
    msgdefnmcnfmdelete
    lblDefwdRctn
    msgCaption
End Enum
