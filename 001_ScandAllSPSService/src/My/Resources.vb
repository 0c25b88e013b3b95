' The project's culture sets of field display names (Resources/*.resx, embedded as App.<name>).
Imports System.Resources

Namespace My.Resources
    ''' <summary>
    ''' The manager is built once, when the module is first used, and reads nothing until the first
    ''' lookup such as GetString. A base name that matches no embedded resource therefore fails only
    ''' at that lookup, with MissingManifestResourceException.
    ''' </summary>
    Friend Module ResourceSPS
        ''' <summary>
        ''' The base name is the embedded resource's name without its ".resources" ending. The
        ''' assembly is the one this module is compiled into. Each module below follows the same
        ''' pattern for one culture's set of display names.
        ''' </summary>
        Friend ReadOnly Property ResourceManager As New ResourceManager("App.ResourceSPS", GetType(ResourceSPS).Assembly)
    End Module
    Friend Module ResourceSPS_de
        Friend ReadOnly Property ResourceManager As New ResourceManager("App.ResourceSPS_de", GetType(ResourceSPS_de).Assembly)
    End Module
    Friend Module ResourceSPS_es
        Friend ReadOnly Property ResourceManager As New ResourceManager("App.ResourceSPS_es", GetType(ResourceSPS_es).Assembly)
    End Module
    Friend Module ResourceSPS_fr
        Friend ReadOnly Property ResourceManager As New ResourceManager("App.ResourceSPS_fr", GetType(ResourceSPS_fr).Assembly)
    End Module
    Friend Module ResourceSPS_it
        Friend ReadOnly Property ResourceManager As New ResourceManager("App.ResourceSPS_it", GetType(ResourceSPS_it).Assembly)
    End Module
    Friend Module ResourceSPS_ja
        Friend ReadOnly Property ResourceManager As New ResourceManager("App.ResourceSPS_ja", GetType(ResourceSPS_ja).Assembly)
    End Module
    Friend Module ResourceSPS_ko
        Friend ReadOnly Property ResourceManager As New ResourceManager("App.ResourceSPS_ko", GetType(ResourceSPS_ko).Assembly)
    End Module
    Friend Module ResourceSPS_ru
        Friend ReadOnly Property ResourceManager As New ResourceManager("App.ResourceSPS_ru", GetType(ResourceSPS_ru).Assembly)
    End Module
    Friend Module ResourceSPS_pt
        Friend ReadOnly Property ResourceManager As New ResourceManager("App.ResourceSPS_pt", GetType(ResourceSPS_pt).Assembly)
    End Module
    Friend Module ResourceSPS_zh_CN
        Friend ReadOnly Property ResourceManager As New ResourceManager("App.ResourceSPS_zh_CN", GetType(ResourceSPS_zh_CN).Assembly)
    End Module
    Friend Module ResourceSPS_zh_TW
        Friend ReadOnly Property ResourceManager As New ResourceManager("App.ResourceSPS_zh_TW", GetType(ResourceSPS_zh_TW).Assembly)
    End Module
End Namespace
