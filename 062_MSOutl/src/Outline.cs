namespace MSOutl
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// The control under its class's name: IOutlineCtrl, created as OutlineClass.
    /// </summary>
    [ComImport]
    [Guid("BE4F3AC6-AEC9-101A-947B-00DD010F7B46")]
    [CoClass(typeof(OutlineClass))]
    public interface Outline : IOutlineCtrl
    {
    }

    /// <summary>
    /// The control's OutlineEvents as .NET events, answered by OutlineEvents_EventProvider's
    /// add_/remove_ pairs over the control's connection point. The events themselves are not
    /// declared here: the provider's pairs are plain methods in C#, which can't implement them.
    /// </summary>
    [ComEventInterface(typeof(OutlineEvents), typeof(OutlineEvents_EventProvider))]
    public interface OutlineEvents_Event
    {
    }
}
