using System;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.ComponentModel;
using System.Windows.Forms;
using MCI;

namespace AxMCI
{
	/// <summary>
	/// This class makes the ActiveX Control methods, properties, events and its eventperams available as a .NET component.
	/// </summary>
	[DesignTimeVisible(true), DefaultProperty("_Command"), DefaultEvent("BackClick"), AxHost.Clsid("{c1a8af25-1257-101b-8fb0-0020af039ca3}")]
	public class AxMMControl : AxHost
	{
		#region AxMMControl constructor
		/// <summary>
		/// The string passed to the base constructor must match the Clsid attribute on the class,
		/// because AxHost creates the ActiveX control from it.
		/// </summary>
		public AxMMControl() : base("c1a8af25-1257-101b-8fb0-0020af039ca3") 
		{
			// Registers AboutBox so the hosting designer can show the control's own about box.
			SetAboutBoxDelegate (new AboutBoxDelegate (AboutBox));
		}
		#endregion

		#region Interface to the original COM-control's methods and properties
		/// <summary>
		/// DispId values tie each property to the control's dispatch member; changing one breaks
		/// the mapping even though the .NET name stays the same.
		/// </summary>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(21)]
		public virtual System.String DeviceType
		{
			get
			{
				// Throwing here, rather than returning a default, marks the control as not yet
				// created or already released.
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("DeviceType", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.DeviceType;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("DeviceType", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.DeviceType = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(2)]
		public virtual System.Boolean AutoEnable
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("AutoEnable", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.AutoEnable;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("AutoEnable", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.AutoEnable = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(3)]
		public virtual System.Boolean PrevVisible
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("PrevVisible", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.PrevVisible;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("PrevVisible", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.PrevVisible = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(4)]
		public virtual System.Boolean NextVisible
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("NextVisible", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.NextVisible;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("NextVisible", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.NextVisible = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(5)]
		public virtual System.Boolean PlayVisible
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("PlayVisible", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.PlayVisible;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("PlayVisible", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.PlayVisible = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(6)]
		public virtual System.Boolean PauseVisible
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("PauseVisible", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.PauseVisible;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("PauseVisible", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.PauseVisible = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(7)]
		public virtual System.Boolean BackVisible
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("BackVisible", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.BackVisible;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("BackVisible", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.BackVisible = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(8)]
		public virtual System.Boolean StepVisible
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("StepVisible", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.StepVisible;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("StepVisible", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.StepVisible = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(9)]
		public virtual System.Boolean StopVisible
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("StopVisible", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.StopVisible;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("StopVisible", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.StopVisible = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(10)]
		public virtual System.Boolean RecordVisible
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("RecordVisible", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.RecordVisible;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("RecordVisible", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.RecordVisible = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(11)]
		public virtual System.Boolean EjectVisible
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("EjectVisible", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.EjectVisible;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("EjectVisible", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.EjectVisible = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(12)]
		public virtual System.Boolean PrevEnabled
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("PrevEnabled", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.PrevEnabled;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("PrevEnabled", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.PrevEnabled = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(13)]
		public virtual System.Boolean NextEnabled
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("NextEnabled", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.NextEnabled;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("NextEnabled", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.NextEnabled = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(14)]
		public virtual System.Boolean PlayEnabled
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("PlayEnabled", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.PlayEnabled;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("PlayEnabled", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.PlayEnabled = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(15)]
		public virtual System.Boolean PauseEnabled
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("PauseEnabled", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.PauseEnabled;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("PauseEnabled", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.PauseEnabled = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(16)]
		public virtual System.Boolean BackEnabled
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("BackEnabled", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.BackEnabled;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("BackEnabled", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.BackEnabled = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(17)]
		public virtual System.Boolean StepEnabled
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("StepEnabled", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.StepEnabled;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("StepEnabled", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.StepEnabled = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(18)]
		public virtual System.Boolean StopEnabled
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("StopEnabled", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.StopEnabled;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("StopEnabled", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.StopEnabled = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(19)]
		public virtual System.Boolean RecordEnabled
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("RecordEnabled", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.RecordEnabled;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("RecordEnabled", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.RecordEnabled = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(20)]
		public virtual System.Boolean EjectEnabled
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("EjectEnabled", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.EjectEnabled;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("EjectEnabled", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.EjectEnabled = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(22)]
		public virtual System.String FileName
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("FileName", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.FileName;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("FileName", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.FileName = value;
			}
		}

		/// <summary>
		/// Browsable(false) hides this from the property grid; it is still reachable from code once
		/// the control exists.
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(23)]
		public virtual System.String Command
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("Command", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.Command;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("Command", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.Command = value;
			}
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(24)]
		public virtual System.Boolean Notify
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("Notify", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.Notify;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("Notify", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.Notify = value;
			}
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(25)]
		public virtual System.Boolean Wait
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("Wait", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.Wait;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("Wait", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.Wait = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(26)]
		public virtual System.Boolean Shareable
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("Shareable", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.Shareable;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("Shareable", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.Shareable = value;
			}
		}

		/// <summary>
		/// Enum-typed properties pass the MCI enum value straight through; the wrapper does no
		/// validation.
		/// </summary>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(27)]
		public virtual MCI.OrientationConstants Orientation
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("Orientation", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.Orientation;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("Orientation", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.Orientation = value;
			}
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(28)]
		public virtual System.String ErrorMessage
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("ErrorMessage", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.ErrorMessage;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("ErrorMessage", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.ErrorMessage = value;
			}
		}

		/// <summary>
		/// From and To are plain integers passed to the control unchanged; the wrapper applies no
		/// range check.
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(29)]
		public virtual System.Int32 From
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("From", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.From;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("From", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.From = value;
			}
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(30)]
		public virtual System.Int32 To
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("To", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.To;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("To", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.To = value;
			}
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(31)]
		public virtual System.Boolean CanEject
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("CanEject", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.CanEject;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("CanEject", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.CanEject = value;
			}
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(32)]
		public virtual System.Boolean CanPlay
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("CanPlay", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.CanPlay;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("CanPlay", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.CanPlay = value;
			}
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(33)]
		public virtual System.Boolean CanRecord
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("CanRecord", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.CanRecord;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("CanRecord", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.CanRecord = value;
			}
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(34)]
		public virtual System.Boolean CanStep
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("CanStep", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.CanStep;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("CanStep", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.CanStep = value;
			}
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(35)]
		public virtual System.Int32 Mode
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("Mode", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.Mode;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("Mode", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.Mode = value;
			}
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(36)]
		public virtual System.Int32 Length
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("Length", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.Length;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("Length", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.Length = value;
			}
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(37)]
		public virtual System.Int32 Position
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("Position", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.Position;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("Position", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.Position = value;
			}
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(38)]
		public virtual System.Int32 Start
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("Start", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.Start;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("Start", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.Start = value;
			}
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(39)]
		public virtual System.Int32 TimeFormat
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("TimeFormat", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.TimeFormat;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("TimeFormat", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.TimeFormat = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(40)]
		public virtual System.Boolean Silent
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("Silent", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.Silent;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("Silent", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.Silent = value;
			}
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(41)]
		public virtual System.Int32 Track
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("Track", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.Track;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("Track", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.Track = value;
			}
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(42)]
		public virtual System.Int32 Tracks
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("Tracks", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.Tracks;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("Tracks", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.Tracks = value;
			}
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(43)]
		public virtual System.Int32 TrackLength
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("TrackLength", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.TrackLength;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("TrackLength", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.TrackLength = value;
			}
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(44)]
		public virtual System.Int32 TrackPosition
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("TrackPosition", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.TrackPosition;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("TrackPosition", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.TrackPosition = value;
			}
		}

		/// <summary>
		/// Int16 matches the control's declared type, so values outside the Int16 range cannot be
		/// passed.
		/// </summary>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(45)]
		public virtual System.Int16 UpdateInterval
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("UpdateInterval", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.UpdateInterval;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("UpdateInterval", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.UpdateInterval = value;
			}
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(46)]
		public virtual System.Boolean UsesWindows
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("UsesWindows", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.UsesWindows;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("UsesWindows", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.UsesWindows = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(47)]
		public virtual System.Int32 Frames
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("Frames", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.Frames;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("Frames", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.Frames = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(48)]
		public virtual MCI.RecordModeConstants RecordMode
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("RecordMode", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.RecordMode;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("RecordMode", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.RecordMode = value;
			}
		}

		/// <summary>
		/// The display window handle is an Int32, so on 64-bit processes a handle must fit in 32
		/// bits to be passed.
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(49)]
		public virtual System.Int32 hWndDisplay
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("hWndDisplay", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.hWndDisplay;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("hWndDisplay", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.hWndDisplay = value;
			}
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(50)]
		public virtual System.Int16 NotifyValue
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("NotifyValue", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.NotifyValue;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("NotifyValue", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.NotifyValue = value;
			}
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(51)]
		public virtual System.String NotifyMessage
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("NotifyMessage", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.NotifyMessage;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("NotifyMessage", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.NotifyMessage = value;
			}
		}

		/// <summary>
		/// Named CtlEnabled because AxHost already defines Enabled; it reads and writes the
		/// control's own Enabled member.
		/// </summary>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(52)]
		public virtual System.Boolean CtlEnabled
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("CtlEnabled", AxHost.ActiveXInvokeKind.PropertyGet);
				// Maps to ocx.Enabled, not to a CtlEnabled member on the control.
				return ocx.Enabled;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("CtlEnabled", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.Enabled = value;
			}
		}

		/// <summary>
		/// DispId -504 is the standard border-style dispatch member; Bindable allows data binding
		/// to it.
		/// </summary>
		[Bindable(true), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(-504)]
		public virtual MCI.BorderStyleConstants BorderStyle
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("BorderStyle", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.BorderStyle;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("BorderStyle", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.BorderStyle = value;
			}
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(53)]
		public virtual System.Int16 Error
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("Error", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.Error;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("Error", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.Error = value;
			}
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(54)]
		public virtual System.Int16 DeviceID
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("DeviceID", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.DeviceID;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("DeviceID", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.DeviceID = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(1)]
		public virtual MCI.MousePointerConstants MousePointer
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("MousePointer", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.MousePointer;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("MousePointer", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.MousePointer = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), ComAliasName("stdole.IPictureDisp"), DispId(55)]
		public virtual System.Drawing.Image MouseIcon
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("MouseIcon", AxHost.ActiveXInvokeKind.PropertyGet);
				// The control returns an OLE picture; AxHost converts it to a
				// System.Drawing.Image, and the cast relies on that result being an Image or null.
				return (System.Drawing.Image)GetPictureFromIPicture(ocx.MouseIcon);
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("MouseIcon", AxHost.ActiveXInvokeKind.PropertySet);
				// The reverse conversion turns the managed image into the OLE picture interface
				// the control expects.
				ocx.MouseIcon = (stdole.IPictureDisp)GetIPictureFromPicture(value);
			}
		}

		/// <summary>
		/// ComAliasName records the member as a plain 32-bit handle; the value is the control's own
		/// window handle as reported by the control.
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), ComAliasName("System.Int32"), DispId(-515)]
		public virtual System.Int32 hWnd
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("hWnd", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.hWnd;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("hWnd", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.hWnd = value;
			}
		}

		/// <summary>
		/// DispId 0 marks this as the control's default member; DefaultProperty on the class points
		/// the designer at it.
		/// </summary>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(false), DispId(0)]
		public virtual System.String _Command
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("_Command", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx._Command;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("_Command", AxHost.ActiveXInvokeKind.PropertySet);
				ocx._Command = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DispId(1551)]
		public virtual MCI.OLEDropConstants OLEDropMode
		{
			get
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("OLEDropMode", AxHost.ActiveXInvokeKind.PropertyGet);
				return ocx.OLEDropMode;
			}
			set
			{
				if (ocx == null) throw new AxHost.InvalidActiveXStateException("OLEDropMode", AxHost.ActiveXInvokeKind.PropertySet);
				ocx.OLEDropMode = value;
			}
		}

		/// <summary>
		/// Events are raised only while the sink from CreateSink stays connected; with no
		/// connection they never fire.
		/// </summary>
		public event DmciEvents_OLEDragDropEventHandler OLEDragDrop;
		public event DmciEvents_OLEDragOverEventHandler OLEDragOver;
		public event DmciEvents_OLECompleteDragEventHandler OLECompleteDrag;
		public event DmciEvents_OLESetDataEventHandler OLESetData;
		public event DmciEvents_OLEGiveFeedbackEventHandler OLEGiveFeedback;
		public event DmciEvents_OLEStartDragEventHandler OLEStartDrag;
		public event DmciEvents_PrevCompletedEventHandler PrevCompleted;
		public event DmciEvents_EjectCompletedEventHandler EjectCompleted;
		public event DmciEvents_RecordCompletedEventHandler RecordCompleted;
		public event DmciEvents_StopCompletedEventHandler StopCompleted;
		public event DmciEvents_StepCompletedEventHandler StepCompleted;
		public event DmciEvents_BackCompletedEventHandler BackCompleted;
		public event DmciEvents_PauseCompletedEventHandler PauseCompleted;
		public event DmciEvents_PlayCompletedEventHandler PlayCompleted;
		public event DmciEvents_NextCompletedEventHandler NextCompleted;
		public event System.EventHandler StatusUpdate;
		public event System.EventHandler EjectLostFocus;
		public event System.EventHandler EjectGotFocus;
		public event System.EventHandler RecordLostFocus;
		public event System.EventHandler RecordGotFocus;
		public event System.EventHandler StopGotFocus;
		public event System.EventHandler StopLostFocus;
		public event System.EventHandler StepLostFocus;
		public event System.EventHandler StepGotFocus;
		public event System.EventHandler BackLostFocus;
		public event System.EventHandler BackGotFocus;
		public event System.EventHandler PauseLostFocus;
		public event System.EventHandler PauseGotFocus;
		public event System.EventHandler PlayLostFocus;
		public event System.EventHandler PlayGotFocus;
		public event System.EventHandler NextLostFocus;
		public event System.EventHandler NextGotFocus;
		public event System.EventHandler PrevLostFocus;
		public event System.EventHandler PrevGotFocus;
		public event DmciEvents_EjectClickEventHandler EjectClick;
		public event DmciEvents_RecordClickEventHandler RecordClick;
		public event DmciEvents_StopClickEventHandler StopClick;
		public event DmciEvents_StepClickEventHandler StepClick;
		public event DmciEvents_PauseClickEventHandler PauseClick;
		public event DmciEvents_PlayClickEventHandler PlayClick;
		public event DmciEvents_NextClickEventHandler NextClick;
		public event DmciEvents_PrevClickEventHandler PrevClick;
		public event DmciEvents_BackClickEventHandler BackClick;
		/// <summary>
		/// Done is the event the rest of the form code listens to for operation end; it fires only
		/// through the multicaster.
		/// </summary>
		public event DmciEvents_DoneEventHandler Done;

		#endregion
		#region VB CompatibleSupport

		/// <summary>
		/// Starts an OLE drag from the control; the OLE drag events that follow come back through
		/// the multicaster.
		/// </summary>
		public virtual void OLEDrag()
		{
			if (ocx == null) throw new AxHost.InvalidActiveXStateException("OLEDrag", AxHost.ActiveXInvokeKind.MethodInvoke);
			ocx.OLEDrag();
		}

		/// <summary>
		/// Named CtlRefresh so it does not collide with Control.Refresh; it calls the control's own
		/// Refresh.
		/// </summary>
		public virtual void CtlRefresh()
		{
			if (ocx == null) throw new AxHost.InvalidActiveXStateException("CtlRefresh", AxHost.ActiveXInvokeKind.MethodInvoke);
			ocx.Refresh();
		}

		/// <summary>
		/// Also used as the about-box delegate registered in the constructor, so it throws the same
		/// way when the control is missing.
		/// </summary>
		public virtual void AboutBox()
		{
			if (ocx == null) throw new AxHost.InvalidActiveXStateException("AboutBox", AxHost.ActiveXInvokeKind.MethodInvoke);
			ocx.AboutBox();
		}

		#endregion
		#region Handling of events
		/// <summary>
		/// AxHost calls this to subscribe to the control's outgoing events; the cookie kept here is
		/// the only handle DetachSink has for unsubscribing.
		/// </summary>
		protected override void CreateSink()
		{	
			try 
			{
				// The multicaster must exist before the connection point is opened, because the
				// cookie hands it to the control as the sink for MCI.DmciEvents.
				eventMulticaster = new AxMMControlEventMulticaster(this);
				// If connecting fails, the exception is swallowed and no control event reaches the
				// wrapper's events, while properties and methods keep working.
				cookie = new AxHost.ConnectionPointCookie(ocx, eventMulticaster, typeof(MCI.DmciEvents));
			}
			catch (Exception)
			{
			}
		}

		/// <summary>
		/// Undoes CreateSink so the control stops calling into the multicaster and, through it,
		/// into this wrapper.
		/// </summary>
		protected override void DetachSink()
		{
			try
			{	
				// cookie is null when CreateSink failed before assigning it; that
				// NullReferenceException is swallowed by the catch below, as is any failure from
				// Disconnect.
				cookie.Disconnect();
			}
			catch (Exception)
			{
			}
		}
    
		/// <summary>
		/// AxHost calls this once the underlying ActiveX control exists, before any wrapper member
		/// can reach the control, so ocx stays null until then.
		/// </summary>
		protected override void AttachInterfaces()
		{
			try
			{	
				// Failure to obtain the control's interface is swallowed, leaving ocx null; every
				// property and method then throws InvalidActiveXStateException instead of a cast
				// or null error.
				ocx = (MCI.Imci) GetOcx();
			}
			catch (Exception)
			{
			}
		}


		/// <summary>
		/// Null until AttachInterfaces succeeds; every wrapper member tests it first and throws
		/// InvalidActiveXStateException naming itself and the access kind.
		/// </summary>
		private MCI.Imci ocx;
		/// <summary>
		/// Held in a field so the sink stays referenced by this wrapper for as long as the
		/// connection is open.
		/// </summary>
		private AxMMControlEventMulticaster eventMulticaster = null;
		/// <summary>
		/// Set only by a successful CreateSink; DetachSink relies on it to disconnect.
		/// </summary>
		private AxHost.ConnectionPointCookie cookie;

		#endregion Event handling

		#region EventMulticaster
		// A repeat of AxMMControlEventMulticaster.cs, written against another form of the control's
		// events and of the event objects (DmciEvents_*Event); the file's class is the one built.
#if NESTED_EVENT_MULTICASTER
		/// <summary>
		/// This class hold the actual event delegates and handles the event propagation from client to control
		/// </summary>
		[ClassInterface(ClassInterfaceType.None)]
		private class AxMMControlEventMulticaster : MCI.DmciEvents
		{
		
			/// <summary>
			/// The control reaches the wrapper only through this back reference, so the wrapper
			/// stays reachable while the connection point holds the sink.
			/// </summary>
			private AxMMControl parent;

			public AxMMControlEventMulticaster(AxMMControl parent)
			{
				this.parent = parent;
			}
		
			public void OLEDragDrop(object Data, ref int Effect, int Button, int Shift, int X, int Y)
			{
				// The event object gets a copy of Effect; changes a handler makes reach the
				// control only through the copy-back after the handlers run.
				DmciEvents_OLEDragDropEvent e = new DmciEvents_OLEDragDropEvent(Data, Effect, Button, Shift, X, Y);
				parent.RaiseOnOLEDragDrop(parent, e ); 
				// Effect is passed by reference, so the value a handler leaves in e.Effect is
				// copied back to the control, letting form code choose the drop effect.
				Effect = (int)e.Effect;
			}

			public void OLEDragOver(object Data, ref int Effect, int Button, int Shift, int X, int Y, int State)
			{
				DmciEvents_OLEDragOverEvent e = new DmciEvents_OLEDragOverEvent(Data, Effect, Button, Shift, X, Y, State);
				parent.RaiseOnOLEDragOver(parent, e ); 
				// As with OLEDragDrop, copies back the effect chosen by handlers during the
				// drag-over.
				Effect = (int)e.Effect;
			}

			public void OLECompleteDrag(ref int Effect)
			{
				DmciEvents_OLECompleteDragEvent e = new DmciEvents_OLECompleteDragEvent(Effect);
				parent.RaiseOnOLECompleteDrag(parent, e ); 
				// Returns the handler's final effect to the control through the ref parameter.
				Effect = (int)e.Effect;
			}

			public void OLESetData(ref object Data, ref short DataFormat)
			{
				DmciEvents_OLESetDataEvent e = new DmciEvents_OLESetDataEvent(Data, DataFormat);
				parent.RaiseOnOLESetData(parent, e ); 
				// Only DataFormat is written back; Data, although passed by reference, keeps the
				// value the control supplied even if a handler replaces e's data.
				DataFormat = (short)e.DataFormat;
			}

			public void OLEGiveFeedback(ref int Effect)
			{
				DmciEvents_OLEGiveFeedbackEvent e = new DmciEvents_OLEGiveFeedbackEvent(Effect);
				parent.RaiseOnOLEGiveFeedback(parent, e ); 
				// Returns the handler's feedback effect to the control through the ref parameter.
				Effect = (int)e.Effect;
			}

			public void OLEStartDrag(ref object Data, ref int AllowedEffects)
			{
				// Data and AllowedEffects are copied into the event object, so handlers adjust
				// them there rather than through the COM references.
				DmciEvents_OLEStartDragEvent e = new DmciEvents_OLEStartDragEvent(Data, AllowedEffects);
				parent.RaiseOnOLEStartDrag(parent, e ); 
				// Only AllowedEffects is written back; a replacement Data object set on e is not
				// passed back to the control.
				AllowedEffects = (int)e.AllowedEffects;
			}

			/// <summary>
			/// Completion and click events carry only the control's error code, wrapped unchanged
			/// in an event object; nothing is returned to the control.
			/// </summary>
			public void PrevCompleted(MCI.MCIErrorConstants ErrorCode)
			{
				DmciEvents_PrevCompletedEvent e = new DmciEvents_PrevCompletedEvent(ErrorCode);
				parent.RaiseOnPrevCompleted(parent, e ); 
			}

			public void EjectCompleted(MCI.MCIErrorConstants ErrorCode)
			{
				DmciEvents_EjectCompletedEvent e = new DmciEvents_EjectCompletedEvent(ErrorCode);
				parent.RaiseOnEjectCompleted(parent, e ); 
			}

			public void RecordCompleted(MCI.MCIErrorConstants ErrorCode)
			{
				DmciEvents_RecordCompletedEvent e = new DmciEvents_RecordCompletedEvent(ErrorCode);
				parent.RaiseOnRecordCompleted(parent, e ); 
			}

			public void StopCompleted(MCI.MCIErrorConstants ErrorCode)
			{
				DmciEvents_StopCompletedEvent e = new DmciEvents_StopCompletedEvent(ErrorCode);
				parent.RaiseOnStopCompleted(parent, e ); 
			}

			public void StepCompleted(MCI.MCIErrorConstants ErrorCode)
			{
				DmciEvents_StepCompletedEvent e = new DmciEvents_StepCompletedEvent(ErrorCode);
				parent.RaiseOnStepCompleted(parent, e ); 
			}

			public void BackCompleted(MCI.MCIErrorConstants ErrorCode)
			{
				DmciEvents_BackCompletedEvent e = new DmciEvents_BackCompletedEvent(ErrorCode);
				parent.RaiseOnBackCompleted(parent, e ); 
			}

			public void PauseCompleted(MCI.MCIErrorConstants ErrorCode)
			{
				DmciEvents_PauseCompletedEvent e = new DmciEvents_PauseCompletedEvent(ErrorCode);
				parent.RaiseOnPauseCompleted(parent, e ); 
			}

			public void PlayCompleted(MCI.MCIErrorConstants ErrorCode)
			{
				DmciEvents_PlayCompletedEvent e = new DmciEvents_PlayCompletedEvent(ErrorCode);
				parent.RaiseOnPlayCompleted(parent, e ); 
			}

			public void NextCompleted(MCI.MCIErrorConstants ErrorCode)
			{
				DmciEvents_NextCompletedEvent e = new DmciEvents_NextCompletedEvent(ErrorCode);
				parent.RaiseOnNextCompleted(parent, e ); 
			}

			/// <summary>
			/// Events without arguments pass the EventArgs from the control through as it is, with
			/// the parent as sender.
			/// </summary>
			public void StatusUpdate(System.EventArgs e)
			{
				parent.RaiseOnStatusUpdate(parent, e ); 
			}

			public void EjectLostFocus(System.EventArgs e)
			{
				parent.RaiseOnEjectLostFocus(parent, e ); 
			}

			public void EjectGotFocus(System.EventArgs e)
			{
				parent.RaiseOnEjectGotFocus(parent, e ); 
			}

			public void RecordLostFocus(System.EventArgs e)
			{
				parent.RaiseOnRecordLostFocus(parent, e ); 
			}

			public void RecordGotFocus(System.EventArgs e)
			{
				parent.RaiseOnRecordGotFocus(parent, e ); 
			}

			public void StopGotFocus(System.EventArgs e)
			{
				parent.RaiseOnStopGotFocus(parent, e ); 
			}

			public void StopLostFocus(System.EventArgs e)
			{
				parent.RaiseOnStopLostFocus(parent, e ); 
			}

			public void StepLostFocus(System.EventArgs e)
			{
				parent.RaiseOnStepLostFocus(parent, e ); 
			}

			public void StepGotFocus(System.EventArgs e)
			{
				parent.RaiseOnStepGotFocus(parent, e ); 
			}

			public void BackLostFocus(System.EventArgs e)
			{
				parent.RaiseOnBackLostFocus(parent, e ); 
			}

			public void BackGotFocus(System.EventArgs e)
			{
				parent.RaiseOnBackGotFocus(parent, e ); 
			}

			public void PauseLostFocus(System.EventArgs e)
			{
				parent.RaiseOnPauseLostFocus(parent, e ); 
			}

			public void PauseGotFocus(System.EventArgs e)
			{
				parent.RaiseOnPauseGotFocus(parent, e ); 
			}

			public void PlayLostFocus(System.EventArgs e)
			{
				parent.RaiseOnPlayLostFocus(parent, e ); 
			}

			public void PlayGotFocus(System.EventArgs e)
			{
				parent.RaiseOnPlayGotFocus(parent, e ); 
			}

			public void NextLostFocus(System.EventArgs e)
			{
				parent.RaiseOnNextLostFocus(parent, e ); 
			}

			public void NextGotFocus(System.EventArgs e)
			{
				parent.RaiseOnNextGotFocus(parent, e ); 
			}

			public void PrevLostFocus(System.EventArgs e)
			{
				parent.RaiseOnPrevLostFocus(parent, e ); 
			}

			public void PrevGotFocus(System.EventArgs e)
			{
				parent.RaiseOnPrevGotFocus(parent, e ); 
			}

			/// <summary>
			/// Click events carry the error code, but nothing a handler sets on the event object is
			/// returned to the control.
			/// </summary>
			public void EjectClick(MCI.MCIErrorConstants ErrorCode)
			{
				DmciEvents_EjectClickEvent e = new DmciEvents_EjectClickEvent(ErrorCode);
				parent.RaiseOnEjectClick(parent, e ); 
			}

			public void RecordClick(MCI.MCIErrorConstants ErrorCode)
			{
				DmciEvents_RecordClickEvent e = new DmciEvents_RecordClickEvent(ErrorCode);
				parent.RaiseOnRecordClick(parent, e ); 
			}

			public void StopClick(MCI.MCIErrorConstants ErrorCode)
			{
				DmciEvents_StopClickEvent e = new DmciEvents_StopClickEvent(ErrorCode);
				parent.RaiseOnStopClick(parent, e ); 
			}

			public void StepClick(MCI.MCIErrorConstants ErrorCode)
			{
				DmciEvents_StepClickEvent e = new DmciEvents_StepClickEvent(ErrorCode);
				parent.RaiseOnStepClick(parent, e ); 
			}

			public void PauseClick(MCI.MCIErrorConstants ErrorCode)
			{
				DmciEvents_PauseClickEvent e = new DmciEvents_PauseClickEvent(ErrorCode);
				parent.RaiseOnPauseClick(parent, e ); 
			}

			public void PlayClick(MCI.MCIErrorConstants ErrorCode)
			{
				DmciEvents_PlayClickEvent e = new DmciEvents_PlayClickEvent(ErrorCode);
				parent.RaiseOnPlayClick(parent, e ); 
			}

			public void NextClick(MCI.MCIErrorConstants ErrorCode)
			{
				DmciEvents_NextClickEvent e = new DmciEvents_NextClickEvent(ErrorCode);
				parent.RaiseOnNextClick(parent, e ); 
			}

			public void PrevClick(MCI.MCIErrorConstants ErrorCode)
			{
				DmciEvents_PrevClickEvent e = new DmciEvents_PrevClickEvent(ErrorCode);
				parent.RaiseOnPrevClick(parent, e ); 
			}

			public void BackClick(MCI.MCIErrorConstants ErrorCode)
			{
				DmciEvents_BackClickEvent e = new DmciEvents_BackClickEvent(ErrorCode);
				parent.RaiseOnBackClick(parent, e ); 
			}

			/// <summary>
			/// The control raises this with the error code when an operation ends; it is forwarded
			/// like the completion events.
			/// </summary>
			public void Done(MCI.MCIErrorConstants ErrorCode)
			{
				DmciEvents_DoneEvent e = new DmciEvents_DoneEvent(ErrorCode);
				parent.RaiseOnDone(parent, e ); 
			}

		}
#endif
		#endregion


		#region Delegator
		/// <summary>
		/// These raisers are internal so only the multicaster inside this assembly fires the public
		/// events; the sender is always this wrapper.
		/// </summary>
		internal void RaiseOnOLEDragDrop(object sender, DmciEvents_OLEDragDropEvent e )
		{
			// Raising with no subscribers is a no-op; handlers run in subscription order on the
			// calling thread, and an exception from one stops the rest.
			if (OLEDragDrop!= null) OLEDragDrop(sender, e);
		}


		internal void RaiseOnOLEDragOver(object sender, DmciEvents_OLEDragOverEvent e )
		{
			if (OLEDragOver!= null) OLEDragOver(sender, e);
		}


		internal void RaiseOnOLECompleteDrag(object sender, DmciEvents_OLECompleteDragEvent e )
		{
			if (OLECompleteDrag!= null) OLECompleteDrag(sender, e);
		}


		internal void RaiseOnOLESetData(object sender, DmciEvents_OLESetDataEvent e )
		{
			if (OLESetData!= null) OLESetData(sender, e);
		}


		internal void RaiseOnOLEGiveFeedback(object sender, DmciEvents_OLEGiveFeedbackEvent e )
		{
			if (OLEGiveFeedback!= null) OLEGiveFeedback(sender, e);
		}


		internal void RaiseOnOLEStartDrag(object sender, DmciEvents_OLEStartDragEvent e )
		{
			if (OLEStartDrag!= null) OLEStartDrag(sender, e);
		}


		internal void RaiseOnPrevCompleted(object sender, DmciEvents_PrevCompletedEvent e )
		{
			if (PrevCompleted!= null) PrevCompleted(sender, e);
		}


		internal void RaiseOnEjectCompleted(object sender, DmciEvents_EjectCompletedEvent e )
		{
			if (EjectCompleted!= null) EjectCompleted(sender, e);
		}


		internal void RaiseOnRecordCompleted(object sender, DmciEvents_RecordCompletedEvent e )
		{
			if (RecordCompleted!= null) RecordCompleted(sender, e);
		}


		internal void RaiseOnStopCompleted(object sender, DmciEvents_StopCompletedEvent e )
		{
			if (StopCompleted!= null) StopCompleted(sender, e);
		}


		internal void RaiseOnStepCompleted(object sender, DmciEvents_StepCompletedEvent e )
		{
			if (StepCompleted!= null) StepCompleted(sender, e);
		}


		internal void RaiseOnBackCompleted(object sender, DmciEvents_BackCompletedEvent e )
		{
			if (BackCompleted!= null) BackCompleted(sender, e);
		}


		internal void RaiseOnPauseCompleted(object sender, DmciEvents_PauseCompletedEvent e )
		{
			if (PauseCompleted!= null) PauseCompleted(sender, e);
		}


		internal void RaiseOnPlayCompleted(object sender, DmciEvents_PlayCompletedEvent e )
		{
			if (PlayCompleted!= null) PlayCompleted(sender, e);
		}


		internal void RaiseOnNextCompleted(object sender, DmciEvents_NextCompletedEvent e )
		{
			if (NextCompleted!= null) NextCompleted(sender, e);
		}


		/// <summary>
		/// StatusUpdate uses plain EventHandler, so subscribers receive the control's EventArgs
		/// unchanged.
		/// </summary>
		internal void RaiseOnStatusUpdate(object sender, System.EventArgs e )
		{
			if (StatusUpdate!= null) StatusUpdate(sender, e);
		}


		internal void RaiseOnEjectLostFocus(object sender, System.EventArgs e )
		{
			if (EjectLostFocus!= null) EjectLostFocus(sender, e);
		}


		internal void RaiseOnEjectGotFocus(object sender, System.EventArgs e )
		{
			if (EjectGotFocus!= null) EjectGotFocus(sender, e);
		}


		internal void RaiseOnRecordLostFocus(object sender, System.EventArgs e )
		{
			if (RecordLostFocus!= null) RecordLostFocus(sender, e);
		}


		internal void RaiseOnRecordGotFocus(object sender, System.EventArgs e )
		{
			if (RecordGotFocus!= null) RecordGotFocus(sender, e);
		}


		internal void RaiseOnStopGotFocus(object sender, System.EventArgs e )
		{
			if (StopGotFocus!= null) StopGotFocus(sender, e);
		}


		internal void RaiseOnStopLostFocus(object sender, System.EventArgs e )
		{
			if (StopLostFocus!= null) StopLostFocus(sender, e);
		}


		internal void RaiseOnStepLostFocus(object sender, System.EventArgs e )
		{
			if (StepLostFocus!= null) StepLostFocus(sender, e);
		}


		internal void RaiseOnStepGotFocus(object sender, System.EventArgs e )
		{
			if (StepGotFocus!= null) StepGotFocus(sender, e);
		}


		internal void RaiseOnBackLostFocus(object sender, System.EventArgs e )
		{
			if (BackLostFocus!= null) BackLostFocus(sender, e);
		}


		internal void RaiseOnBackGotFocus(object sender, System.EventArgs e )
		{
			if (BackGotFocus!= null) BackGotFocus(sender, e);
		}


		internal void RaiseOnPauseLostFocus(object sender, System.EventArgs e )
		{
			if (PauseLostFocus!= null) PauseLostFocus(sender, e);
		}


		internal void RaiseOnPauseGotFocus(object sender, System.EventArgs e )
		{
			if (PauseGotFocus!= null) PauseGotFocus(sender, e);
		}


		internal void RaiseOnPlayLostFocus(object sender, System.EventArgs e )
		{
			if (PlayLostFocus!= null) PlayLostFocus(sender, e);
		}


		internal void RaiseOnPlayGotFocus(object sender, System.EventArgs e )
		{
			if (PlayGotFocus!= null) PlayGotFocus(sender, e);
		}


		internal void RaiseOnNextLostFocus(object sender, System.EventArgs e )
		{
			if (NextLostFocus!= null) NextLostFocus(sender, e);
		}


		internal void RaiseOnNextGotFocus(object sender, System.EventArgs e )
		{
			if (NextGotFocus!= null) NextGotFocus(sender, e);
		}


		internal void RaiseOnPrevLostFocus(object sender, System.EventArgs e )
		{
			if (PrevLostFocus!= null) PrevLostFocus(sender, e);
		}


		internal void RaiseOnPrevGotFocus(object sender, System.EventArgs e )
		{
			if (PrevGotFocus!= null) PrevGotFocus(sender, e);
		}


		internal void RaiseOnEjectClick(object sender, DmciEvents_EjectClickEvent e )
		{
			if (EjectClick!= null) EjectClick(sender, e);
		}


		internal void RaiseOnRecordClick(object sender, DmciEvents_RecordClickEvent e )
		{
			if (RecordClick!= null) RecordClick(sender, e);
		}


		internal void RaiseOnStopClick(object sender, DmciEvents_StopClickEvent e )
		{
			if (StopClick!= null) StopClick(sender, e);
		}


		internal void RaiseOnStepClick(object sender, DmciEvents_StepClickEvent e )
		{
			if (StepClick!= null) StepClick(sender, e);
		}


		internal void RaiseOnPauseClick(object sender, DmciEvents_PauseClickEvent e )
		{
			if (PauseClick!= null) PauseClick(sender, e);
		}


		internal void RaiseOnPlayClick(object sender, DmciEvents_PlayClickEvent e )
		{
			if (PlayClick!= null) PlayClick(sender, e);
		}


		internal void RaiseOnNextClick(object sender, DmciEvents_NextClickEvent e )
		{
			if (NextClick!= null) NextClick(sender, e);
		}


		internal void RaiseOnPrevClick(object sender, DmciEvents_PrevClickEvent e )
		{
			if (PrevClick!= null) PrevClick(sender, e);
		}


		internal void RaiseOnBackClick(object sender, DmciEvents_BackClickEvent e )
		{
			if (BackClick!= null) BackClick(sender, e);
		}


		internal void RaiseOnDone(object sender, DmciEvents_DoneEvent e )
		{
			if (Done!= null) Done(sender, e);
		}

		#endregion
	}
}
