''' <summary>
''' What a document folder tree is shown for: None views a tree, CasePlan and Matter maintain a case
''' plan's or a matter's tree, Options adds the document manager's folder actions, and
''' byMatterFolders and byCaseplanFolders pick folders from a matter's or a case plan's tree.
''' </summary>
Public Enum DocFolderMaintenanceMode
    None
    CasePlan
    Matter
    byMatterFolders
    byCaseplanFolders
    Options
End Enum

''' <summary>The folder id that stands for no particular folder (the tree's "All" node).</summary>
Public Enum SharedFolderType
    None = 0
End Enum
