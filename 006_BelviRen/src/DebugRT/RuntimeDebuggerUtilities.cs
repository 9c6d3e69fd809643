using SybeTraAppUtils.Utilities;
using BelviRen.GsaGeometry;
using BelviRen.GsaGeometry.Points_Complex;
using BelviRen.Modeler;
using BelviRen.Utilities;
using System;
using System.Linq;
using System.Threading;
using System.Windows.Threading;
using System.Collections.Generic;
using System.Windows;

namespace BelviRen.DebugRT
{
	/// <summary>
	/// Process-wide step debugger shared by the worker thread running parts and the UI thread, with
	/// all state held in static fields.
	/// </summary>
	public static class RuntimeDebuggerUtilities
	{
		#region Fields

		static bool _DebugEnabled = false;

		static Dispatcher _dispatcher = null;

		/// <summary>
		/// The top entry, the most recently pushed after re-sorting, is the active breakpoint.
		/// </summary>
		static Stack<Tuple<BreakPointOptionEnum, int>> _breakpointOptionStack = new Stack<Tuple<BreakPointOptionEnum, int>>();

		/// <summary>
		/// Two participants: the suspended worker and the UI call to Resume or Step; each
		/// SignalAndWait blocks until the other side arrives.
		/// </summary>
		static Barrier _bar = new Barrier(2);

		static bool _IsSuspended = false;

		static bool _AbortSubassemblyOnNextGeometryComponent = false;

		static bool _AbortCorridor = false;

		static string _Message = string.Empty;

		static Subassembly _subassy = null;

		static GsaGeometryBase _geom = null;

		private delegate void StartSuspendDelegate();

		#endregion

		#region Public Methods

		public static void EnableDebugger()
		{
			_DebugEnabled = true;
		}

		/// <summary>
		/// Resumes first so a suspended worker is not left blocked on the barrier after debugging
		/// is switched off.
		/// </summary>
		public static void DisableDebugger()
		{
			if (_IsSuspended)
			{
				Resume();
			}
			_DebugEnabled = false;
		}

		public static event EventHandler Suspending;

		public static void SetMainThreadDispatcher(Dispatcher disp)
		{
			_dispatcher = disp;
		}

		public static bool Started { get; set; }

		/// <summary>
		/// Clears pending breakpoints and abort flags, then releases any suspended worker.
		/// </summary>
		public static void Reset()
		{
			_breakpointOptionStack.Clear();
			_AbortSubassemblyOnNextGeometryComponent = false;
			_AbortCorridor = false;
			if (_IsSuspended)
			{
				Resume();
			}

		}

		public static BreakPointOptionEnum GetCurrentBreakpointOption()
		{
			BreakPointOptionEnum BreakpointOption = BreakPointOptionEnum.None;
			if (_DebugEnabled)
			{
				if (_breakpointOptionStack.HasItems())
				{
					BreakpointOption = _breakpointOptionStack.Peek().Item1;
				}
			}
			return BreakpointOption;
		}

		/// <summary>
		/// Returns -1 when no breakpoint is pending, matching the id used for
		/// BeforeNextGeometryComponent.
		/// </summary>
		public static int BreakpointTargetId
		{
			get
			{
				if (!_breakpointOptionStack.HasItems())
				{
					return -1;
				}
				return _breakpointOptionStack.Peek().Item2;
			}
		}

		/// <summary>
		/// BeforeNextGeometryComponent matches any id; SpecificGeometryComponent matches only the
		/// targeted id.
		/// </summary>
		public static bool ShouldBreakBeforeExecuteComponent(int componentId)
		{
			BreakPointOptionEnum BreakpointOption = GetCurrentBreakpointOption();
			int targetId = BreakpointTargetId;
			bool b = BreakpointOption == BreakPointOptionEnum.BeforeNextGeometryComponent
				|| (BreakpointOption == BreakPointOptionEnum.SpecificGeometryComponent
				&& targetId == componentId);
			return b;
		}

		public static bool ShouldBreakOnTerminate()
		{
			return GetCurrentBreakpointOption() == BreakPointOptionEnum.BeforeTerminate;
		}

		/// <summary>
		/// This function, if the barrier hasn't been made yet, will make a new barrier object at the ready 
		/// so that execution can be paused
		/// </summary>
		private static void MakeNewBarrier()
		{
			// the barrier between the debug thread and the debugger (the UI thread)
			if (_bar.IsNull())
			{
				_bar = new Barrier(2);
			}
		}

		/// <summary>
		/// Only acts once Started, enabled, not already suspended and with a dispatcher set;
		/// otherwise it returns at once and execution carries on.
		/// </summary>
		public static void Suspend()
		{
			if (Started && !_IsSuspended && _DebugEnabled && _dispatcher.IsNotNull())
			{
				// if the caller thread is the same as the UI thread
				// there's probably some kind of test going on, so we don't need to go async on the 
				// UI dispatcher
				if (Thread.CurrentThread == _dispatcher.Thread)
				{
					StartSuspend();
				}
				else
				{
					// we're on a different thread, so we need to start the suspend on the UI thread and then
					// barrier until the debugger's done having a breakpoint crisis.
					StartSuspendDelegate sd = new StartSuspendDelegate(StartSuspend);
					// Invoke is synchronous, so the worker stays blocked here until StartSuspend's
					// barrier wait completes.
					_dispatcher.Invoke(sd); // block until next resume.
				}
			}
		}

		/// <summary>
		/// Runs on the UI thread when reached through Suspend; the Suspending event is raised
		/// before the barrier wait so handlers run before the block.
		/// </summary>
		private static void StartSuspend()
		{
			if (Started)
			{
				// let people know if they're interested that we're going into debugger mode.
				if (Suspending.IsNotNull())
				{
					Suspending(null, null);
				}

				MakeNewBarrier();

				// Set before waiting so Resume or Step called during the wait can see the
				// suspended state.
				_IsSuspended = true;
				_bar.SignalAndWait(); // wait for gigantomegatron command to restart
			}
		}

		/// <summary>
		/// Must be called from a thread other than the one blocked in StartSuspend, or the
		/// two-party barrier can never complete.
		/// </summary>
		public static void Resume()
		{
			if (Started && _bar.IsNotNull() && _IsSuspended)
			{
				// once we resume from a breakpoiont option, that breakpoint option is done.
				if (_breakpointOptionStack.HasItems())
				{
					// The breakpoint just hit is removed so the next one on the stack becomes
					// active.
					_breakpointOptionStack.Pop();
				}

				// ok gigantomegatron is done, so release the threads
				_bar.SignalAndWait();
				_IsSuspended = false;
			}
		}

		/// <summary>
		/// Replaces the current breakpoint with BeforeNextGeometryComponent so execution stops
		/// again at the next component.
		/// </summary>
		public static void Step()
		{
			if (Started && _bar.IsNotNull() && _IsSuspended)
			{
				// once we resume from a breakpoiont option, that breakpoint option is done.
				_breakpointOptionStack.Pop();
				_breakpointOptionStack.Push(new Tuple<BreakPointOptionEnum, int>(BreakPointOptionEnum.BeforeNextGeometryComponent, -1));


				// ok gigantomegatron is done, so release the threads
				_bar.SignalAndWait();
				_IsSuspended = false;
			}
		}

		public static void SetBreakpoint(BreakPointOptionEnum BreakpointOption, int targetId = -1)
		{
			if (_DebugEnabled)
			{
				// BeforeTerminate gets int.MaxValue and BeforeNextGeometryComponent gets -1,
				// whatever id the caller passed.
				if (BreakpointOption == BreakPointOptionEnum.BeforeTerminate)
				{
					targetId = int.MaxValue;
				}
				else if (BreakpointOption == BreakPointOptionEnum.BeforeNextGeometryComponent)
				{
					targetId = -1;
				}
				

				_breakpointOptionStack.Push(new Tuple<BreakPointOptionEnum, int>(BreakpointOption, targetId));
				// Pushing the list back reverses order; a stack enumerates top first, so
				// re-pushing puts the previous top at the bottom.
				var l = _breakpointOptionStack.ToList();
				l = l.OrderByDescending(tup => tup.Item2).ToList();
				_breakpointOptionStack.Clear();
				foreach (var tup in l)
				{
					_breakpointOptionStack.Push(tup);
				}
			}
		}
		#endregion

		/// <summary>
		/// Reading this clears the per-subassembly flag, so each request aborts only once; the
		/// corridor flag stays set until Reset.
		/// </summary>
		public static bool AbortSubassemblyOnNextGeometryComponent
		{
			get
			{
				try
				{
					return (_AbortSubassemblyOnNextGeometryComponent || _AbortCorridor);
				}
				finally
				{
					_AbortSubassemblyOnNextGeometryComponent = false;
				}
			}
		}

		public static string Message
		{
			get
			{
				return _Message;
			}
		}

		/// <summary>
		/// The message is overwritten by each abort request, so only the last one is kept.
		/// </summary>
		public static void AbortSubassemblyOnNext(string message = "")
		{
			_AbortSubassemblyOnNextGeometryComponent = true;
			_Message = message;
		}

		public static void AbortCorridor(string message = "")
		{
			_AbortCorridor = true;
			_Message = message;
		}

		public static Subassembly GetActiveSubassembly()
		{
			return _subassy;
		}

		public static event EventHandler ActiveSubassemblyRegistered;

		/// <summary>
		/// Raises ActiveSubassemblyRegistered with the subassembly as sender and null event args.
		/// </summary>
		public static void RegisterActiveSubassembly(Subassembly subassy)
		{
			// store the currently active subassembly
			_subassy = subassy;
			if (ActiveSubassemblyRegistered.IsNotNull())
			{
				ActiveSubassemblyRegistered(subassy, null);
			}
		}

		public static GsaGeometryBase GetCurrentGeometryComponent()
		{
			return _geom;
		}

		public static void RegisterCurrentGeometryComponent(GsaGeometryBase geom)
		{
			_geom = geom;
		}

		public static bool IsSuspended
		{
			get { return _IsSuspended; }
		}

		public static bool IsEnabled
		{
			get { return _DebugEnabled; }
		}
	}
}
