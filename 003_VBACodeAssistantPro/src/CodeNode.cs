using VBACodeAssistantPro;
using static VBACodeAssistantPro.DBEnum;

/// <summary>
/// One entry in the snippet library tree, placed under the node whose full path is ParentNodePath.
/// The MaxLength attributes cap the stored text at 256 characters, or 64 for Tagstring.
/// </summary>
internal class CodeNode
{
    /// <summary>
    /// vca成员  代码归属
    /// </summary>
    public CodeOwnership CodeOwnership { get; set; }


    /// <summary>
    /// vca成员 树目录的父亲节点 全路径
    /// </summary>
    [MaxLength(256)]
    public string ParentNodePath { get; set; }



    /// <summary>
    /// vca成员 树目录节点的类型
    /// </summary>
    public NodeType NodeType { get; set; }


    
    /// <summary>
    /// vca成员  分支展开则为真 
    /// </summary>
    public  bool BranchExpanded { get; set; }



    /// <summary>
    /// 节点名称
    /// </summary>
    [MaxLength(256)]
    public string NodeName { get; set; }

    
    
    /// <summary>
    /// vca成员 代码内容类型 包括代码片断 demo 等等
    /// </summary>
    public CodeType CodeType { get; set; }


    /// <summary>
    /// 所属行业类别
    /// </summary>
    public IndustryCategory IndustryCategory { get; set; }


    /// <summary>
    /// 代码应用于哪些软件
    /// </summary>
    public CodeApplication CodeApplications { get; set; }


    /// <summary>
    /// vca成员 可见性 权限分组
    /// </summary>
    public ShortcutHandler.Edition PermissionGroup { get; set; }


    /// <summary>
    /// 说明文字
    /// </summary>
    [MaxLength(256)]
    public string Description { get; set; }

    
    /// <summary>
    /// 标签字符串序列
    /// </summary>
    [MaxLength(64)]
    public string Tagstring { get; set; }

    /// <summary>
    /// 演示代码的路径
    /// </summary>
    [MaxLength(256)]
    public string DemoPathOrUrl { get; set; }

    /// <summary>
    /// 是否支持64位office
    /// </summary>
    public bool SupportX64 { get; set; }

    /// <summary>
    /// node是否有效
    /// </summary>
    public bool valid { get; set; }
}
