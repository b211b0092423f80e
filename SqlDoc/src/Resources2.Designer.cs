/// <summary>
///   Класс ресурса со строгой типизацией для поиска локализованных строк и т.д.
/// </summary>
[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
[global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
internal sealed class Resources2 {
    
    private static global::System.Resources.ResourceManager resourceMan;
    
    private static global::System.Globalization.CultureInfo resourceCulture;
    
    [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
    internal Resources2() {
    }
    
    /// <summary>
    ///   Возвращает кэшированный экземпляр ResourceManager, использованный этим классом.
    /// </summary>
    internal static global::System.Resources.ResourceManager ResourceManager() {
        if (object.ReferenceEquals(resourceMan, null)) {
            global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("SqlDoc.Resources", typeof(Resources2).Assembly);
            resourceMan = temp;
        }
        return resourceMan;
    }
    
    /// <summary>
    ///   Возвращает культуру, используемую при обращении к ресурсам.
    /// </summary>
    internal static global::System.Globalization.CultureInfo GetCulture() {
        return resourceCulture;
    }
    
    /// <summary>
    ///   Задаёт культуру, используемую при обращении к ресурсам.
    /// </summary>
    internal static void SetCulture(global::System.Globalization.CultureInfo value) {
        resourceCulture = value;
    }
    
    /// <summary>
    ///   Поиск локализованного ресурса типа System.Drawing.Bitmap.
    /// </summary>
    internal static System.Drawing.Bitmap LoadBitmap1() {
        object obj = ResourceManager().GetObject("arrow", resourceCulture);
        return ((System.Drawing.Bitmap)(obj));
    }
    
    /// <summary>
    ///   Поиск локализованного ресурса типа System.Drawing.Bitmap.
    /// </summary>
    internal static System.Drawing.Bitmap LoadBitmap2() {
        object obj = ResourceManager().GetObject("AttributeOL", resourceCulture);
        return ((System.Drawing.Bitmap)(obj));
    }
    
    /// <summary>
    ///   Поиск локализованного ресурса типа System.Drawing.Bitmap.
    /// </summary>
    internal static System.Drawing.Bitmap LoadBitmap3() {
        object obj = ResourceManager().GetObject("AttributeP", resourceCulture);
        return ((System.Drawing.Bitmap)(obj));
    }
    
    /// <summary>
    ///   Поиск локализованного ресурса типа System.Drawing.Icon, аналогичного (Значок).
    /// </summary>
    internal static System.Drawing.Icon LoadIcon1() {
        object obj = ResourceManager().GetObject("attributepr", resourceCulture);
        return ((System.Drawing.Icon)(obj));
    }
    
    /// <summary>
    ///   Поиск локализованного ресурса типа System.Drawing.Bitmap.
    /// </summary>
    internal static System.Drawing.Bitmap LoadBitmap4() {
        object obj = ResourceManager().GetObject("CheckDefs", resourceCulture);
        return ((System.Drawing.Bitmap)(obj));
    }
    
    /// <summary>
    ///   Поиск локализованного ресурса типа System.Drawing.Icon, аналогичного (Значок).
    /// </summary>
    internal static System.Drawing.Icon LoadIcon2() {
        object obj = ResourceManager().GetObject("Form", resourceCulture);
        return ((System.Drawing.Icon)(obj));
    }
    
    /// <summary>
    ///   Поиск локализованного ресурса типа System.Drawing.Bitmap.
    /// </summary>
    internal static System.Drawing.Bitmap LoadBitmap5() {
        object obj = ResourceManager().GetObject("ClosedFolder", resourceCulture);
        return ((System.Drawing.Bitmap)(obj));
    }
    
    /// <summary>
    ///   Поиск локализованного ресурса типа System.Drawing.Bitmap.
    /// </summary>
    internal static System.Drawing.Bitmap LoadBitmap6() {
        object obj = ResourceManager().GetObject("ExecuteNext", resourceCulture);
        return ((System.Drawing.Bitmap)(obj));
    }
    
    /// <summary>
    ///   Поиск локализованного ресурса типа System.Drawing.Bitmap.
    /// </summary>
    internal static System.Drawing.Bitmap LoadBitmap7() {
        object obj = ResourceManager().GetObject("ExecuteNotNext", resourceCulture);
        return ((System.Drawing.Bitmap)(obj));
    }
    
    /// <summary>
    ///   Поиск локализованного ресурса типа System.Drawing.Bitmap.
    /// </summary>
    internal static System.Drawing.Bitmap LoadBitmap8() {
        object obj = ResourceManager().GetObject("FieldOL", resourceCulture);
        return ((System.Drawing.Bitmap)(obj));
    }
    
    /// <summary>
    ///   Поиск локализованного ресурса типа System.Drawing.Bitmap.
    /// </summary>
    internal static System.Drawing.Bitmap LoadBitmap9() {
        object obj = ResourceManager().GetObject("FieldP", resourceCulture);
        return ((System.Drawing.Bitmap)(obj));
    }
    
    /// <summary>
    ///   Поиск локализованного ресурса типа System.Drawing.Bitmap.
    /// </summary>
    internal static System.Drawing.Bitmap LoadBitmap10() {
        object obj = ResourceManager().GetObject("FromHistory", resourceCulture);
        return ((System.Drawing.Bitmap)(obj));
    }
    
    /// <summary>
    ///   Поиск локализованного ресурса типа System.Drawing.Icon, аналогичного (Значок).
    /// </summary>
    internal static System.Drawing.Icon LoadIcon3() {
        object obj = ResourceManager().GetObject("Function", resourceCulture);
        return ((System.Drawing.Icon)(obj));
    }
    
    /// <summary>
    ///   Поиск локализованного ресурса типа System.Drawing.Bitmap.
    /// </summary>
    internal static System.Drawing.Bitmap LoadBitmap11() {
        object obj = ResourceManager().GetObject("RefObject", resourceCulture);
        return ((System.Drawing.Bitmap)(obj));
    }
    
    /// <summary>
    ///   Поиск локализованного ресурса типа System.Drawing.Bitmap.
    /// </summary>
    internal static System.Drawing.Bitmap LoadBitmap12() {
        object obj = ResourceManager().GetObject("Resource3", resourceCulture);
        return ((System.Drawing.Bitmap)(obj));
    }
    
    /// <summary>
    ///   Поиск локализованного ресурса типа System.Drawing.Icon, аналогичного (Значок).
    /// </summary>
    internal static System.Drawing.Icon LoadIcon4() {
        object obj = ResourceManager().GetObject("Rule", resourceCulture);
        return ((System.Drawing.Icon)(obj));
    }
    
    /// <summary>
    ///   Поиск локализованного ресурса типа System.Drawing.Icon, аналогичного (Значок).
    /// </summary>
    internal static System.Drawing.Icon LoadIcon5() {
        object obj = ResourceManager().GetObject("RuleI", resourceCulture);
        return ((System.Drawing.Icon)(obj));
    }
    
    /// <summary>
    ///   Поиск локализованного ресурса типа System.Drawing.Icon, аналогичного (Значок).
    /// </summary>
    internal static System.Drawing.Icon LoadIcon6() {
        object obj = ResourceManager().GetObject("SProc", resourceCulture);
        return ((System.Drawing.Icon)(obj));
    }
}
