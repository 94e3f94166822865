' Permission codes of a folder, as tblFMDirPermissions and tblFMDirectoriesPermission hold them.
Friend Module permissions

    Friend Enum FMPermissions
        Read = 4
    End Enum

End Module
