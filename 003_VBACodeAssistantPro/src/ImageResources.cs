using System.CodeDom.Compiler;
using System.Diagnostics;
using System.Drawing;
using System.Globalization;
using System.Resources;

[GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0")]
[DebuggerNonUserCode]
internal sealed class ImageResources
{
    private static ResourceManager resourceMan;

    private static CultureInfo resourceCulture;

    internal static ResourceManager ResourceManager()
    {
        if (resourceMan == null)
        {
            resourceMan = new ResourceManager(StringTable.bir(523268071), typeof(ImageResources).Assembly);
        }
        return resourceMan;
    }

    internal static CultureInfo Culture()
    {
        return resourceCulture;
    }

    internal static void SetCulture(CultureInfo culture)
    {
        resourceCulture = culture;
    }

    internal static Bitmap Picture01()
    {
        return (Bitmap)ResourceManager().GetObject(StringTable.bir(523267866), resourceCulture);
    }

    internal static Bitmap Picture02()
    {
        return (Bitmap)ResourceManager().GetObject(StringTable.bir(523267844), resourceCulture);
    }

    internal static Bitmap Picture03()
    {
        return (Bitmap)ResourceManager().GetObject(StringTable.bir(523267899), resourceCulture);
    }

    internal static Bitmap Picture04()
    {
        return (Bitmap)ResourceManager().GetObject(StringTable.bir(523267882), resourceCulture);
    }

    internal static Bitmap Picture05()
    {
        return (Bitmap)ResourceManager().GetObject(StringTable.bir(523267929), resourceCulture);
    }

    internal static Bitmap Picture06()
    {
        return (Bitmap)ResourceManager().GetObject(StringTable.bir(523267912), resourceCulture);
    }

    internal static Bitmap Picture07()
    {
        return (Bitmap)ResourceManager().GetObject(StringTable.bir(523267967), resourceCulture);
    }

    internal static Bitmap Picture08()
    {
        return (Bitmap)ResourceManager().GetObject(StringTable.bir(523267950), resourceCulture);
    }

    internal static Bitmap Picture09()
    {
        return (Bitmap)ResourceManager().GetObject(StringTable.bir(523267741), resourceCulture);
    }

    internal static Bitmap Picture10()
    {
        return (Bitmap)ResourceManager().GetObject(StringTable.bir(523267724), resourceCulture);
    }

    internal static Bitmap Picture11()
    {
        return (Bitmap)ResourceManager().GetObject(StringTable.bir(523267715), resourceCulture);
    }

    internal static Bitmap Picture12()
    {
        return (Bitmap)ResourceManager().GetObject(StringTable.bir(523267757), resourceCulture);
    }

    internal static Bitmap Picture13()
    {
        return (Bitmap)ResourceManager().GetObject(StringTable.bir(523267800), resourceCulture);
    }

    internal static Bitmap Picture14()
    {
        return (Bitmap)ResourceManager().GetObject(StringTable.bir(523267787), resourceCulture);
    }

    internal static Bitmap Picture15()
    {
        return (Bitmap)ResourceManager().GetObject(StringTable.bir(523267838), resourceCulture);
    }

    internal static Bitmap Picture16()
    {
        return (Bitmap)ResourceManager().GetObject(StringTable.bir(523267605), resourceCulture);
    }

    internal static Bitmap Picture17()
    {
        return (Bitmap)ResourceManager().GetObject(StringTable.bir(523267621), resourceCulture);
    }
}
