// Stand-in for the type library of the Multimedia MCI control (MCI32.OCX), the interop types
// AxMCI's wrapper is written against. The control drives Windows' MCI devices (winmm), which this
// machine doesn't have, and no ActiveX control can be created here: these are the names only, so
// that the wrapper builds; its members keep answering "no control" as when the OCX is missing.
namespace MCI
{
    /// <summary>
    /// These enums declare no members in this stub, unlike the control's type library, which
    /// defines named constants for them (orientation, record mode, border style and so on). Here a
    /// value can only be made by casting a number.
    /// </summary>
    public enum OrientationConstants { }
    public enum RecordModeConstants { }
    public enum BorderStyleConstants { }
    public enum MousePointerConstants { }
    public enum OLEDropConstants { }

    /// <summary>The OLE data object the control hands with its drag events.</summary>
    public interface DataObject { }

    /// <summary>The control's properties and methods.</summary>
    public interface Imci
    {
        string DeviceType { get; set; }
        bool AutoEnable { get; set; }
        bool PrevVisible { get; set; }
        bool NextVisible { get; set; }
        bool PlayVisible { get; set; }
        bool PauseVisible { get; set; }
        bool BackVisible { get; set; }
        bool StepVisible { get; set; }
        bool StopVisible { get; set; }
        bool RecordVisible { get; set; }
        bool EjectVisible { get; set; }
        bool PrevEnabled { get; set; }
        bool NextEnabled { get; set; }
        bool PlayEnabled { get; set; }
        bool PauseEnabled { get; set; }
        bool BackEnabled { get; set; }
        bool StepEnabled { get; set; }
        bool StopEnabled { get; set; }
        bool RecordEnabled { get; set; }
        bool EjectEnabled { get; set; }
        string FileName { get; set; }
        string Command { get; set; }
        bool Notify { get; set; }
        bool Wait { get; set; }
        bool Shareable { get; set; }
        OrientationConstants Orientation { get; set; }
        string ErrorMessage { get; set; }
        int From { get; set; }
        int To { get; set; }
        bool CanEject { get; set; }
        bool CanPlay { get; set; }
        bool CanRecord { get; set; }
        bool CanStep { get; set; }
        int Mode { get; set; }
        int Length { get; set; }
        int Position { get; set; }
        int Start { get; set; }
        int TimeFormat { get; set; }
        bool Silent { get; set; }
        int Track { get; set; }
        int Tracks { get; set; }
        int TrackLength { get; set; }
        int TrackPosition { get; set; }
        short UpdateInterval { get; set; }
        bool UsesWindows { get; set; }
        int Frames { get; set; }
        RecordModeConstants RecordMode { get; set; }
        int hWndDisplay { get; set; }
        short NotifyValue { get; set; }
        string NotifyMessage { get; set; }
        bool Enabled { get; set; }
        BorderStyleConstants BorderStyle { get; set; }
        short Error { get; set; }
        short DeviceID { get; set; }
        MousePointerConstants MousePointer { get; set; }
        stdole.IPictureDisp MouseIcon { get; set; }
        int hWnd { get; set; }
        string _Command { get; set; }
        OLEDropConstants OLEDropMode { get; set; }
        void OLEDrag();
        void Refresh();
        void AboutBox();
    }

    /// <summary>The control's events, as its event sink receives them.</summary>
    public interface DmciEvents
    {
        void OLEDragDrop(ref DataObject data, ref int effect, ref short button, ref short shift, ref float x, ref float y);
        void OLEDragOver(ref DataObject data, ref int effect, ref short button, ref short shift, ref float x, ref float y, ref short state);
        void OLECompleteDrag(ref int effect);
        void OLESetData(ref DataObject data, ref short dataFormat);
        void OLEGiveFeedback(ref int effect, ref bool defaultCursors);
        void OLEStartDrag(ref DataObject data, ref int allowedEffects);
        void PrevCompleted(ref int errorcode);
        void EjectCompleted(ref int errorcode);
        void RecordCompleted(ref int errorcode);
        void StopCompleted(ref int errorcode);
        void StepCompleted(ref int errorcode);
        void BackCompleted(ref int errorcode);
        void PauseCompleted(ref int errorcode);
        void PlayCompleted(ref int errorcode);
        void NextCompleted(ref int errorcode);
        void StatusUpdate();
        void EjectLostFocus();
        void EjectGotFocus();
        void RecordLostFocus();
        void RecordGotFocus();
        void StopGotFocus();
        void StopLostFocus();
        void StepLostFocus();
        void StepGotFocus();
        void BackLostFocus();
        void BackGotFocus();
        void PauseLostFocus();
        void PauseGotFocus();
        void PlayLostFocus();
        void PlayGotFocus();
        void NextLostFocus();
        void NextGotFocus();
        void PrevLostFocus();
        void PrevGotFocus();
        void EjectClick(ref short cancel);
        void RecordClick(ref short cancel);
        void StopClick(ref short cancel);
        void StepClick(ref short cancel);
        void PauseClick(ref short cancel);
        void PlayClick(ref short cancel);
        void NextClick(ref short cancel);
        void PrevClick(ref short cancel);
        void BackClick(ref short cancel);
        void Done(ref short notifyCode);
    }
}
