/*
 * Runs per-organization encryption key rotation through its stages: an estimate, then a rotation
 * that can be paused, resumed or driven by a time schedule, then completion. Each public call
 * reads the org's state from the state manager and rejects moves from the wrong state or from an
 * org held by another webfarm node. Estimates and rotations run as background tasks whose
 * continuations write their results back to the state manager. Per-org cancel sources let
 * CancelEstimate, PauseRotation and Shutdown stop that work. Scheduler services call back into
 * PauseRotation and ResumeRotation with isScheduled set, and Initialize rebuilds timers and
 * restarts work for this node after a restart.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

using ValvoVex.DMZ.Core;
using static ValvoVex.DMZ.Core.AuditLogActions;
using ValvoVex.DMZ.Core.Cryptography;
using ValvoVex.DMZ.Crosscutting.Contracts;
using ValvoVex.DMZ.KeyManagementService.Estimation;
using ValvoVex.DMZ.KeyManagementService.Properties;
using ValvoVex.Net.Mail;

using ApplicationKeyRotationState = ValvoVex.DMZ.Application.Contracts.KeyManagement.KeyRotationState;
using ApplicationKeyRotationSchedule = ValvoVex.DMZ.Application.Contracts.KeyManagement.KeyRotationSchedule;

using ServiceKeyRotationInfo = ValvoVex.DMZ.KeyManagementService.State.KeyRotationStateContainer;

using OrgKey = ValvoVex.DMZ.Cryptography.Contracts.OrgKey;
using IOrgKeyProvider = ValvoVex.DMZ.Cryptography.Contracts.IOrgKeyProvider;
using ValvoVex.DMZ.KeyManagementService.Scheduler;


namespace ValvoVex.DMZ.KeyManagementService
{
	#region class KeyRotationService
	public class KeyRotationService : IKeyRotationService
	{
		/// <summary>
		/// Caps the follow-up passes in DoRotation. After the first pass the counter starts at 1,
		/// so passes 1, 2 and 3 can run, and the loop stops once the counter reaches 4.
		/// </summary>
		private const int MAX_RETRIES = 3;
		/// <summary>
		/// Pause before each follow-up pass, in seconds; DoRotation multiplies it by the
		/// milliseconds-per-second constant before calling the sleeper.
		/// </summary>
		private const int DELAY_BETWEEN_RETRIES_SECONDS = 10;

		private readonly ILogger _logger;
		private readonly IDateTimeProvider _dateTimeProvider;
		private readonly State.IStateManager _stateManager;
		private readonly Estimation.IEstimatorFactory _estimatorFactory;
		private readonly IOrgKeyProvider _orgKeyProvider;
		private readonly Rotation.IRotationActionFactory _rotatorFactory;
		private readonly ITimerProvider _timerProvider;
		/// <summary>
		/// Created once from the timer provider in the constructor and used for the blocking wait
		/// between follow-up passes.
		/// </summary>
		private readonly ISleeper _sleeper;
		private readonly ClassLib.IGlobalEngine _auditLogEngine;
		private readonly IEmailNotificationService _notificationService;
		private readonly IRotationSchedulerFactory _schedulerFactory;

		/// <summary>
		/// Supplies NodeId and IsInWebfarm, which GetStateForThisNode and Initialize use to decide
		/// which node owns an org's rotation.
		/// </summary>
		private readonly Crosscutting.Contracts.Settings.WebfarmSettings _webfarmSettings;

		// Concurrent dictionaries: API calls, schedule timers and finishing tasks of different orgs
		// add and remove entries from their own threads at the same time.
		public IDictionary<int, Task> EstimateTasks { get; } = new ConcurrentDictionary<int, Task>();
		public IDictionary<int, Task> RotationTasks { get; } = new ConcurrentDictionary<int, Task>();
		/// <summary>
		/// One estimate cancel source per org. It is present only while DoRotationEstimate is
		/// running for that org, which is how CancelEstimate tells a running estimate from a
		/// finished one.
		/// </summary>
		private readonly IDictionary<int, CancellationTokenSource> _estimationCancelTokenSources;
		/// <summary>
		/// One halt source per org while DoRotation runs. DoRotation adds it with Add, so a second
		/// concurrent run for the same org throws instead of overwriting it, and the finally block
		/// removes it.
		/// </summary>
		private readonly IDictionary<int, CancellationTokenSource> _rotationHaltTokenSources;
		/// <summary>
		/// One scheduler per org with an unfinished rotation. It is created in BeginKeyRotation or
		/// Initialize and removed in ProcessKeyRotationCompletion.
		/// </summary>
		public IDictionary<int, IRotationSchedulerService> SchedulerServices;

		/// <summary>
		/// Used when BeginKeyRotation gets a null schedule; the same instance is shared by every
		/// org that starts without one.
		/// </summary>
		private readonly ApplicationKeyRotationSchedule defaultSchedule = new ApplicationKeyRotationSchedule();


		public KeyRotationService(ILogger logger,
			IDateTimeProvider dateTimeProvider,
			State.IStateManager stateManager, Estimation.IEstimatorFactory estimatorFactory,
			IOrgKeyProvider orgKeyProvider, Rotation.IRotationActionFactory rotatorFactory,
			ITimerProvider timerProvider,
			ClassLib.IGlobalEngine auditLogEngine,
			IEmailNotificationService notificationService,
			IRotationSchedulerFactory schedulerFactory,
			IConfigurationProvider configProvider)
		{
			_logger = logger;
			_dateTimeProvider = dateTimeProvider;
			_stateManager = stateManager;
			_estimatorFactory = estimatorFactory;
			_orgKeyProvider = orgKeyProvider;
			_rotatorFactory = rotatorFactory;
			_timerProvider = timerProvider;
			_sleeper = timerProvider.CreateSleeper();
			_auditLogEngine = auditLogEngine;
			
			_estimationCancelTokenSources = new ConcurrentDictionary<int, CancellationTokenSource>();
			_rotationHaltTokenSources = new ConcurrentDictionary<int, CancellationTokenSource>();
			SchedulerServices = new ConcurrentDictionary<int, IRotationSchedulerService>();

			_notificationService = notificationService;
			_schedulerFactory = schedulerFactory;

			_webfarmSettings = configProvider.GetConfiguration<Crosscutting.Contracts.Settings.WebfarmSettings>();

			// Registers the org key provider with the static Encryption helper, with null for its
			// other two providers, before any rotation work uses it.
			Encryption.SetProviders(_orgKeyProvider, null, null);
		}

		public void Initialize()
		{
			// The state manager is initialized before its states are read, because the loop below
			// relies on persisted state.
			_stateManager.Initialize();

			// Only orgs whose rotation belongs to this webfarm node are restarted here. ToList
			// takes a snapshot, because the calls below change the state manager while the loop
			// runs.
			foreach (var serviceKeyRotationInfo in _stateManager.GetAllStates().Where((s) => s.NodeId == _webfarmSettings.NodeId).ToList())
			{
				// A scheduler is created only for an org that has rotation state, has not
				// finished, and has none registered yet. If the condition fails, schedulerService
				// keeps whatever TryGetValue returned.
				if (!SchedulerServices.TryGetValue(serviceKeyRotationInfo.OrgId, out var schedulerService) &&
					serviceKeyRotationInfo.RotationState != null &&
					serviceKeyRotationInfo.State != ApplicationKeyRotationState.RotationComplete)
				{
					schedulerService = _schedulerFactory.CreateScheduler(serviceKeyRotationInfo.OrgId, PauseRotation, ResumeRotation);
					SchedulerServices.Add(serviceKeyRotationInfo.OrgId, schedulerService);
				}

				var newState = serviceKeyRotationInfo.State;
				// With an enabled schedule, the clock decides the state of an unfinished rotation
				// that is not manually paused. A rotation stopped mid-run may restart paused, or a
				// schedule-paused one may restart running.
				if ((serviceKeyRotationInfo.RotationState?.Schedule.Enabled ?? false) &&
					serviceKeyRotationInfo.State != ApplicationKeyRotationState.RotationComplete &&
					serviceKeyRotationInfo.State != ApplicationKeyRotationState.RotationPaused)
				{
					newState = RotationSchedulerService.GetStateFromSchedule(serviceKeyRotationInfo.RotationState.Schedule, _dateTimeProvider.GetNow());
				}

				// Only three states lead to work. EstimateAvailable, RotationPaused,
				// RotationComplete and any other state are left unchanged, with no timer and no
				// task.
				switch (newState)
				{
					// when changing states, pass true to pause/resume rotation to ignore the schedule

					case ApplicationKeyRotationState.EstimateInProgress:
						_logger.Debug($"{nameof(KeyRotationService)}.{nameof(Initialize)}: Restarting in progress rotation estimate for org {serviceKeyRotationInfo.OrgId}");
						ExecuteKeyRotationEstimate(serviceKeyRotationInfo.OrgId);
						break;
					case ApplicationKeyRotationState.RotationScheduledPaused:
						_logger.Debug($"{nameof(KeyRotationService)}.{nameof(Initialize)}: The rotation for org {serviceKeyRotationInfo.OrgId} is paused by its schedule. Setting timer to resume.");
						// The returned time is the next schedule transition. It is stored as the
						// resume time, but only when the schedule, not the stored state, moved the
						// org into schedule-pause.
						DateTime schedulerNextPauseTime = schedulerService.ResetTimer(serviceKeyRotationInfo.RotationState.Schedule);
						// The state manager is written only when the schedule changed the state.
						// An org that was already schedule-paused just gets its timer back.
						if (newState != serviceKeyRotationInfo.State)
						{
							_stateManager.PauseRotation(serviceKeyRotationInfo.OrgId, true, schedulerNextPauseTime);
						}
						break;
					case ApplicationKeyRotationState.RotationInProgress:
						_logger.Debug($"{nameof(KeyRotationService)}.{nameof(Initialize)}: Resuming in progress rotation for org {serviceKeyRotationInfo.OrgId}");
						DateTime schedulerNextResumeTime = schedulerService.ResetTimer(serviceKeyRotationInfo.RotationState.Schedule);
						// Starts as the stored state. It is replaced by the state manager's result
						// only when the schedule turned a schedule-paused rotation back on, so
						// DoRotation receives state that already shows the resume.
						ServiceKeyRotationInfo rotationStateContainer = serviceKeyRotationInfo;
						if (newState != serviceKeyRotationInfo.State)
						{
							rotationStateContainer = _stateManager.ResumeRotation(serviceKeyRotationInfo.OrgId, true, false, schedulerNextResumeTime);
						}
						ExecuteKeyRotation(serviceKeyRotationInfo.OrgId, rotationStateContainer);
						break;
				}
			}
		}

		public void Shutdown()
		{
			_logger.Info("KeyRotationService.Shutdown: Shutting down any key rotation tasks...");

			// The values are copied first because cancelled tasks remove their own entries in
			// finally blocks while Shutdown goes on.
			foreach (var cancelSource in new List<CancellationTokenSource>(_estimationCancelTokenSources.Values))
			{
				// Estimate tasks are signalled first, then rotations, then scheduler timers, so
				// that no timer fires a scheduled resume that would start new work during
				// shutdown.
				cancelSource.Cancel();
			}

			foreach (var cancelSource in new List<CancellationTokenSource>(_rotationHaltTokenSources.Values))
			{
				cancelSource.Cancel();
			}

			foreach (var schedulerService in new List<IRotationSchedulerService>(SchedulerServices.Values))
			{
				schedulerService.CancelTimer();
			}

			// Takes a snapshot of estimate and rotation tasks. The stored tasks are the
			// continuations, so a cancelled or failed run shows up here as a cancelled task.
			var allTasks = GetAllTasks().ToArray();
			if (allTasks.Length > 0)
			{
				_logger.Debug($"{nameof(KeyRotationService)}.{nameof(Shutdown)}: Awaiting completion of {allTasks.Length} task(s)");

				try
				{
					// Waits up to 5000 ms. A timeout returns false, which is ignored, so shutdown
					// goes on while slow tasks are still running.
					Task.WaitAll(allTasks, 5000);
				}
				catch (AggregateException ex)
				{
					// Cancellation is the expected result after the cancel calls above, so only
					// the first inner exception is inspected and a cancellation is not logged as
					// an error.
					if (!(ex.InnerException is TaskCanceledException))
					{
						_logger.Error("KeyRotationService.Shutdown: Caught exception while awaiting completion of tasks");
						_logger.Exception("KeyRotationService.Shutdown", ex.InnerException);
					}
				}
				catch (Exception ex)
				{
					_logger.Error("KeyRotationService.Shutdown: Caught exception while awaiting completion of tasks");
					_logger.Exception("KeyRotationService.Shutdown", ex);
				}
			}

			_logger.Info("KeyRotationService.Shutdown: Shutdown complete");

			// The state manager is shut down last, so tasks that finished during the wait could
			// still record their state.
			_stateManager.Shutdown();
		}

		/// <summary>
		/// Yields estimate tasks before rotation tasks, read lazily from the live dictionaries;
		/// Shutdown calls ToArray so it works from a fixed list.
		/// </summary>
		private IEnumerable<Task> GetAllTasks()
		{
			foreach (var estimateTask in EstimateTasks.Values)
			{
				yield return estimateTask;
			}
			foreach (var rotationTask in RotationTasks.Values)
			{
				yield return rotationTask;
			}
		}

		public ServiceKeyRotationInfo GetStatus(int orgId)
		{
			return _stateManager.GetState(orgId);
		}

		public ServiceKeyRotationInfo BeginKeyRotationEstimate(int orgId)
		{
			var status = GetStateForThisNode(orgId);

			// An estimate can start only when there is no rotation record or when an earlier
			// estimate is waiting, so an available estimate can be redone.
			if (status.State == ApplicationKeyRotationState.Undefined ||
				status.State == ApplicationKeyRotationState.EstimateAvailable)
			{
				// State goes to EstimateInProgress before the task starts, because
				// ProcessKeyRotationEstimate later rejects any result unless the state is still
				// EstimateInProgress.
				var result = _stateManager.BeginEstimate(orgId);
				_logger.Debug($"{nameof(KeyRotationService)}.{nameof(BeginKeyRotationEstimate)}: Changed state to {nameof(ApplicationKeyRotationState.EstimateInProgress)} for org {orgId}");

				AuditLogBeginKeyRotationEstimate(orgId);

				// DoRotationEstimate runs synchronously up to its first await, so the cancel
				// source is registered before this method returns.
				ExecuteKeyRotationEstimate(orgId);

				return result;
			}

			throw new Api.InvalidOperationException
			{
				Message = $"Cannot begin a key rotation estimate in the current state ({status.State})"
			};
		}


		private ServiceKeyRotationInfo GetStateForThisNode(int orgId)
		{
			var status = _stateManager.GetState(orgId);

			// Returns the state when no rotation exists, when not in a webfarm, or when this node
			// owns it. For example, a state owned by node 2, read on node 1 in a webfarm, throws.
			if (status.State == ApplicationKeyRotationState.Undefined || !_webfarmSettings.IsInWebfarm || status.NodeId == _webfarmSettings.NodeId)
			{
				return status;
			}

			_logger.Warning($"{nameof(KeyRotationService)}.{nameof(GetStateForThisNode)}: Rotation in state {status.State} found for org {orgId} in webfarm node {status.NodeId}; this node is {_webfarmSettings.NodeId}");

			throw new Api.InvalidOperationException
			{
				Message = "Another webfarm node already has a key rotation in progress for this organization"
			};
		}

		private void ExecuteKeyRotationEstimate(int orgId)
		{
			var stopWatch = _timerProvider.CreateStopwatch();

			try
			{
				stopWatch.Start();

				// The stored task is the continuation. With OnlyOnRanToCompletion it ends
				// cancelled when the estimate is cancelled or fails, and then
				// ProcessKeyRotationEstimate does not run for that estimate.
				EstimateTasks[orgId] = DoRotationEstimate(orgId).ContinueWith(t =>
				{
					stopWatch.Stop();
					// Elapsed time covers the whole estimate, from before the tasks start until
					// the continuation runs.
					ProcessKeyRotationEstimate(orgId, t.Result, stopWatch.GetElapsed());
				}, TaskContinuationOptions.OnlyOnRanToCompletion);
			}
			catch (Exception ex)
			{
				stopWatch.Stop();
				_logger.Error($"{nameof(KeyRotationService)}.{nameof(ExecuteKeyRotationEstimate)}: Caught exception while performing key rotation estimate");
				_logger.Exception($"{nameof(KeyRotationService)}.{nameof(ExecuteKeyRotationEstimate)}", ex);
				throw;
			}
		}

		public void CancelEstimate(int orgId)
		{
			var status = GetStateForThisNode(orgId);

			// Cancelling also discards a finished estimate. In EstimateAvailable there is no
			// cancel source, so only the state reset happens and no notice is sent.
			if (status.State != ApplicationKeyRotationState.EstimateInProgress &&
				status.State != ApplicationKeyRotationState.EstimateAvailable)
			{
				throw new Api.InvalidOperationException
				{
					Message = $"Cannot cancel a key rotation estimate in the current state ({status.State})"
				};
			}

			// The cancel source exists only while estimators are running, so the cancellation
			// notice goes out only when a running estimate was actually stopped.
			if (_estimationCancelTokenSources.TryGetValue(orgId, out var cancelSource))
			{
				_logger.Debug($"{nameof(KeyRotationService)}.{nameof(CancelEstimate)}: Cancelling estimation tasks for org {orgId}");

				cancelSource.Cancel();

				NotifyEstimateCanceled(orgId);
			}

			// The state is reset whether or not a task was running. This also makes a late
			// continuation fail its EstimateInProgress check instead of saving the result.
			_stateManager.ResetState(orgId);
		}

		public ServiceKeyRotationInfo BeginKeyRotation(int orgId, string passphrase, ApplicationKeyRotationSchedule schedule)
		{
			var status = GetStateForThisNode(orgId);
			// A rotation can start only from a completed estimate, which is where its totals and
			// conversion rates come from.
			if (status.State != ApplicationKeyRotationState.EstimateAvailable)
			{
				throw new Api.InvalidOperationException
				{
					Message = $"Cannot begin a key rotation in the current state ({status.State})"
				};
			}

			schedule = schedule ?? defaultSchedule;

			var schedulerService = _schedulerFactory.CreateScheduler(orgId, PauseRotation, ResumeRotation);
			// The scheduler is registered before the key changes. Add throws on an org that
			// already has one, which stops the call before a new key is set.
			SchedulerServices.Add(orgId, schedulerService);

			// The old key is read before SetOrgKey, so the audit entry can record both the
			// previous and the new key id.
			var oldOrgKey = _orgKeyProvider.GetOrgKey(orgId);
			var newOrgKey = _orgKeyProvider.SetOrgKey(orgId, passphrase);

			_logger.Debug($"{nameof(KeyRotationService)}.{nameof(BeginKeyRotation)}: Created and registered new key with ID {newOrgKey.IdString}");
			AuditLogSetNewEncryptionKey(orgId, newOrgKey.IdString);

			// The schedule decides the starting state. Outside its window the rotation begins
			// schedule-paused, and its timer will resume it later.
			var newState = RotationSchedulerService.GetStateFromSchedule(schedule, _dateTimeProvider.GetNow());

			// Starts the org's timer and returns the next transition time, which is stored with
			// the new state.
			var nextPauseTime = schedulerService.ResetTimer(schedule);
			var result = _stateManager.BeginRotation(orgId, newState, schedule, nextPauseTime);
			_logger.Debug($"{nameof(KeyRotationService)}.{nameof(BeginKeyRotation)}: Changed state to {newState} for org {orgId}");
			AuditLogBeginKeyRotation(orgId, oldOrgKey.IdString, newOrgKey.IdString);

			// exec rotation work only if we're not in the paused state by schedule
			if (newState == ApplicationKeyRotationState.RotationInProgress)
			{
				ExecuteKeyRotation(orgId, result);
			}

			return result;
		}

		private void ExecuteKeyRotation(int orgId, ServiceKeyRotationInfo currentState)
		{
			try
			{
				// The stored task is the continuation, which completes the rotation only when
				// DoRotation finished without a halt or a fault. A halted rotation leaves the
				// state paused for a later resume.
				RotationTasks[orgId] = DoRotation(orgId, currentState).ContinueWith(t =>
				{
					// Upon completion we need to clean up
					ProcessKeyRotationCompletion(orgId);
				}, TaskContinuationOptions.OnlyOnRanToCompletion);
			}
			catch (Exception ex)
			{
				_logger.Error($"{nameof(KeyRotationService)}.{nameof(ExecuteKeyRotation)}: Caught exception while performing key rotation");
				_logger.Exception($"{nameof(KeyRotationService)}.{nameof(ExecuteKeyRotation)}", ex);
				throw;
			}
		}

		public ServiceKeyRotationInfo PauseRotation(int orgId, bool isScheduled = false, DateTime scheduledResumeTime = default)
		{
			var status = GetStateForThisNode(orgId);

			// Pausing an already paused rotation is a no-op that returns the current state.
			if (status.State == ApplicationKeyRotationState.RotationPaused)
			{
				_logger.Debug($"{nameof(KeyRotationService)}.{nameof(PauseRotation)}: State already paused, returning current state");
				return status;
			}

			// A manual pause may take over a schedule-pause, so that a later scheduled resume is
			// ignored. Any other state throws.
			if (status.State != ApplicationKeyRotationState.RotationInProgress &&
				status.State != ApplicationKeyRotationState.RotationScheduledPaused)
			{
				throw new Api.InvalidOperationException
				{
					Message = $"Cannot pause a key rotation in the current state ({status.State})"
				};
			}

			// Both entries must exist, which holds only while DoRotation is running. A
			// schedule-paused rotation has no halt source and skips the wait.
			if (_rotationHaltTokenSources.TryGetValue(orgId, out var cancelSource) &&
				RotationTasks.TryGetValue(orgId, out var rotationTask))
			{
				_logger.Debug($"{nameof(KeyRotationService)}.{nameof(PauseRotation)}: Halting rotation task for org {orgId}");
				cancelSource.Cancel();

				try
				{
					// Waiting lets the halted run finish its last state writes before the pause is
					// recorded. A halt ends the continuation as cancelled, and that is not logged
					// as an error.
					rotationTask.Wait();
				}
				catch (AggregateException ex)
				{
					if (!(ex.InnerException is TaskCanceledException))
					{
						_logger.Error($"{nameof(KeyRotationService)}.{nameof(PauseRotation)}: Caught exception while awaiting completion of task");
						_logger.Exception($"{nameof(KeyRotationService)}.{nameof(PauseRotation)}", ex.InnerException);
					}
				}
			}

			// A manual pause cancels the timer so the schedule cannot resume it. A scheduled pause
			// comes from the timer itself and leaves it running.
			if (!isScheduled && SchedulerServices.TryGetValue(orgId, out var service))
			{
				service.CancelTimer();
			}

			// Takes the first listed key as the active one and the second as the oldest for the
			// audit entry. With fewer than two keys, ElementAt throws.
			var orgKeys = _orgKeyProvider.ListOrgKeys(orgId).ToList();
			var activeOrgKey = orgKeys.ElementAt(0);
			var oldestOrgKey = orgKeys.ElementAt(1);

			// The state is read again because the rotation may have finished while the task was
			// awaited. In that case its continuation already marked it complete, and no pause is
			// recorded.
			status = _stateManager.GetState(orgId);
			if (status.State == ApplicationKeyRotationState.RotationComplete)
			{
				_logger.Debug($"{nameof(KeyRotationService)}.{nameof(PauseRotation)}: Rotation completed before pause, returning current state");
				return status;
			}

			var result = _stateManager.PauseRotation(orgId, isScheduled, scheduledResumeTime);

			AuditLogPauseKeyRotation(orgId, oldestOrgKey.IdString, activeOrgKey.IdString, isScheduled);

			_logger.Debug($"{nameof(KeyRotationService)}.{nameof(PauseRotation)}: Changed rotation state to {result.State} for org {orgId}");

			return result;
		}

		public ServiceKeyRotationInfo ResumeRotation(int orgId, bool isScheduled = false, DateTime scheduledPauseTime = default)
		{
			var status = GetStateForThisNode(orgId); 
			SchedulerServices.TryGetValue(orgId, out var schedulerService);

			// Resuming a running rotation is a no-op that returns the current state.
			if (status.State == ApplicationKeyRotationState.RotationInProgress)
			{
				_logger.Debug($"{nameof(KeyRotationService)}.{nameof(ResumeRotation)}: State already in progress, returning current state");
				return status;
			}

			// A manual pause takes priority over the schedule. A timer-driven resume is dropped,
			// and the timer is cancelled so it does not fire again.
			if (isScheduled && status.State == ApplicationKeyRotationState.RotationPaused)
			{
				// cancel the timer
				schedulerService.CancelTimer();
				_logger.Debug($"{nameof(KeyRotationService)}.{nameof(ResumeRotation)}: Ignoring scheduled resume since rotation is manually paused.");
				return status;
			}

			if (status.State != ApplicationKeyRotationState.RotationPaused &&
				status.State != ApplicationKeyRotationState.RotationScheduledPaused)
			{
				throw new Api.InvalidOperationException
				{
					Message = $"Cannot resume a key rotation in the current state ({status.State})"
				};
			}

			bool scheduleNewState = false;
			// On a manual resume the schedule is checked again. scheduleNewState is true when the
			// clock currently falls in a schedule-paused period, and the timer is restarted to get
			// a new transition time.
			if (!isScheduled)
			{
				var newState = RotationSchedulerService.GetStateFromSchedule(status.RotationState.Schedule, _dateTimeProvider.GetNow());
				// reset scheduler next pause time
				scheduledPauseTime = schedulerService.ResetTimer(status.RotationState.Schedule);
				scheduleNewState = newState == ApplicationKeyRotationState.RotationScheduledPaused;
			}

			// OrgKey id audit logs
			var orgKeys = _orgKeyProvider.ListOrgKeys(orgId).ToList();
			var activeOrgKey = orgKeys.ElementAt(0);
			var oldestOrgKey = orgKeys.ElementAt(1);

			// Work restarts below only when the state manager reports RotationInProgress. A manual
			// resume outside the schedule window does not start DoRotation.
			var result = _stateManager.ResumeRotation(orgId, isScheduled, scheduleNewState, scheduledPauseTime);

			var state = result.State;
			AuditLogResumeKeyRotation(orgId, oldestOrgKey.IdString, activeOrgKey.IdString, isScheduled);

			_logger.Debug($"{nameof(KeyRotationService)}.{nameof(ResumeRotation)}: Changed rotation state to {state} for org {orgId}");

			if (state == ApplicationKeyRotationState.RotationInProgress)
			{
				ExecuteKeyRotation(orgId, result);
			}

			return result;
		}

		public ServiceKeyRotationInfo SetRotationSchedule(int orgId, ApplicationKeyRotationSchedule schedule)
		{
			var status = GetStateForThisNode(orgId);

			// A schedule can be changed only while a rotation exists and is unfinished, whether it
			// is running, schedule-paused or manually paused.
			if (status.State == ApplicationKeyRotationState.RotationInProgress ||
				status.State == ApplicationKeyRotationState.RotationScheduledPaused ||
				status.State == ApplicationKeyRotationState.RotationPaused)
			{
				SchedulerServices.TryGetValue(orgId, out var schedulerService);
				// The old timer is stopped first, so it cannot fire with the previous schedule
				// while the new one is applied.
				schedulerService.CancelTimer();

				var stateByNewScheduleClock = RotationSchedulerService.GetStateFromSchedule(schedule, _dateTimeProvider.GetNow());

				// A manual pause overrides the new schedule. For example, a paused rotation stays
				// RotationPaused even if the new schedule's window is open now.
				stateByNewScheduleClock = status.State == ApplicationKeyRotationState.RotationPaused ? status.State : stateByNewScheduleClock;

				// OrgKey id audit logs
				var orgKeys = _orgKeyProvider.ListOrgKeys(orgId).ToList();
				var activeOrgKey = orgKeys.ElementAt(0);
				var oldestOrgKey = orgKeys.ElementAt(1);

				_logger.Debug($"{nameof(KeyRotationService)}.{nameof(SetRotationSchedule)}: Set rotation schedule for org {orgId}");
				AuditLogSetRotationSchedule(orgId, oldestOrgKey.IdString, activeOrgKey.IdString);

				DateTime nextPauseTime = default;
				// A manually paused rotation gets no timer and a default next-pause time, so the
				// schedule does not wake it.
				if (stateByNewScheduleClock != ApplicationKeyRotationState.RotationPaused)
				{
					nextPauseTime = schedulerService.ResetTimer(schedule);
				}

				var result = _stateManager.SetRotationSchedule(orgId, schedule, nextPauseTime);

				// When the new schedule changes the state, the scheduled form of resume or pause
				// does the transition, which also writes its own audit entry and starts or halts
				// DoRotation.
				if (stateByNewScheduleClock != status.State)
				{
					if (stateByNewScheduleClock == ApplicationKeyRotationState.RotationInProgress)
					{
						return ResumeRotation(orgId, true, nextPauseTime);
					}
					else if (stateByNewScheduleClock == ApplicationKeyRotationState.RotationScheduledPaused)
					{
						return PauseRotation(orgId, true, nextPauseTime);
					}
				}

				return result;
			}

			throw new Api.InvalidOperationException
			{
				Message = $"Cannot set the key rotation schedule in the current state ({status.State})"
			};
		}

		public void ClearRotationStatus(int orgId)
		{
			var status = GetStateForThisNode(orgId);

			// Only a finished rotation can be cleared; resetting its state allows a new estimate
			// to start.
			if (status.State != ApplicationKeyRotationState.RotationComplete)
			{
				throw new Api.InvalidOperationException
				{
					Message = "Rotation status cannot be cleared while it is in progress."
				};
			}

			_logger.Debug($"{nameof(KeyRotationService)}.{nameof(ClearRotationStatus)}: Clearing completed rotation status for org {orgId}");
			_stateManager.ResetState(orgId);
		}

		#region Estimation Helper Methods

		/// <summary>
		/// Registers a cancel source per org before any estimator runs, so CancelEstimate and
		/// Shutdown can reach it. A new run replaces the entry left by an earlier, cancelled run
		/// for the same org, and each run removes only its own entry.
		/// </summary>
		private async Task<EstimateInfo> DoRotationEstimate(int orgId)
		{
			// Create a token for canceling the rotation estimation process
			var estimationCancelTokenSource = new CancellationTokenSource();
			try
			{
				_estimationCancelTokenSources[orgId] = estimationCancelTokenSource;

				// Estimators run one after another, and each is disposed as soon as its estimate
				// returns. A cancellation or failure skips the rest, and the using block still
				// disposes the current one.
				var estimators = _estimatorFactory.GetEstimators(orgId);

				var results = new List<EstimateInfo>();
				foreach (var estimator in estimators)
				{
					using (estimator)
					{
						results.Add(await estimator.GetEstimate(estimationCancelTokenSource.Token));
					}
				}

				_logger.Debug($"{nameof(KeyRotationService)}.{nameof(DoRotationEstimate)}: All estimation tasks completed");

				// The completion notice is sent before the continuation stores the estimate, and
				// the state is not yet EstimateAvailable when it goes out.
				NotifyEstimateComplete(orgId);

				return AggregateEstimateDetails(results);
			}
			catch (OperationCanceledException)
			{
				_logger.Debug($"{nameof(KeyRotationService)}.{nameof(DoRotationEstimate)}: Estimation tasks cancelled");
				// Rethrowing the cancellation makes the task cancelled, so the
				// OnlyOnRanToCompletion continuation does not store a result.
				throw;
			}
			catch (Exception ex)
			{
				_logger.Error($"{nameof(KeyRotationService)}.{nameof(DoRotationEstimate)}: Caught exception while performing key rotation estimate");
				_logger.Exception($"{nameof(KeyRotationService)}.{nameof(DoRotationEstimate)}", ex);
				throw;
			}
			finally
			{
				// Removing the source in finally keeps a cancelled or failed estimate from leaving
				// a stale entry. Only this run's own source is removed, so a newer run's entry
				// stays. ProcessKeyRotationEstimate removes it again, which is harmless because
				// Remove on a missing key just returns false.
				if (_estimationCancelTokenSources.TryGetValue(orgId, out var registeredSource) &&
					registeredSource == estimationCancelTokenSource)
				{
					_estimationCancelTokenSources.Remove(orgId);
				}
			}
		}

		private void ProcessKeyRotationEstimate(int orgId, EstimateInfo estimateInfo, TimeSpan elapsedTime)
		{
			// CancelEstimate may reset the state after the estimators finish but before this runs.
			// Throwing here faults the continuation and keeps the cancelled estimate from being
			// stored.
			if (_stateManager.GetState(orgId).State != ApplicationKeyRotationState.EstimateInProgress)
			{
				throw new ApplicationException($"{nameof(KeyRotationService)}.{nameof(ProcessKeyRotationEstimate)}: Key rotation estimate is not currently in progress for org {orgId}");
			}

			_logger.Debug($"{nameof(KeyRotationService)}.{nameof(ProcessKeyRotationEstimate)}: Completing key rotation estimate for org {orgId} with {estimateInfo.EstimatedSeconds} seconds");

			_stateManager.CompleteEstimate(orgId, estimateInfo);
			_logger.Debug($"{nameof(KeyRotationService)}.{nameof(ProcessKeyRotationEstimate)}: Changed state to {nameof(ApplicationKeyRotationState.EstimateAvailable)} for org {orgId}");

			// The cancel source was already removed by DoRotationEstimate's finally block, so this
			// removal usually finds nothing.
			_estimationCancelTokenSources.Remove(orgId);
			EstimateTasks.Remove(orgId);

			// Elapsed time is rounded to whole seconds; for example, 12.6 s is logged as 13.
			AuditLogCompleteKeyRotationEstimate(orgId, estimateInfo.EstimatedSeconds, Convert.ToInt32(elapsedTime.TotalSeconds));
		}

		/// <summary>
		/// Every field, conversion rates included, is summed across estimators. For example,
		/// estimators reporting 100 and 50 bytes per second give 150, and 30 s plus 20 s gives 50
		/// s.
		/// </summary>
		private static EstimateInfo AggregateEstimateDetails(IEnumerable<EstimateInfo> infoCollection)
		{
			var result = new EstimateInfo();
			foreach (var info in infoCollection)
			{
				result.EstimatedSeconds += info.EstimatedSeconds;
				result.TotalEncryptedFiles += info.TotalEncryptedFiles;
				result.TotalEncryptedFileBytes += info.TotalEncryptedFileBytes;
				result.TotalEncryptedDatabaseFields += info.TotalEncryptedDatabaseFields;
				result.BytesPerSecondConversionRate += info.BytesPerSecondConversionRate;
				result.FieldsPerSecondConversionRate += info.FieldsPerSecondConversionRate;
			}

			return result;
		}

		#endregion

		#region Rotation Helper Methods

		/// <summary>
		/// Runs the first pass over all rotation actions unless the stored state marks it as done,
		/// then follow-up passes for leftover work. On a resume after a halt, this state lets the
		/// run pick up where it stopped.
		/// </summary>
		private async Task DoRotation(int orgId, ServiceKeyRotationInfo currentState)
		{
			var rotationHaltTokenSource = new CancellationTokenSource();
			// The halt source is added synchronously, before the first await, so a PauseRotation
			// right after ExecuteKeyRotation can find it.
			_rotationHaltTokenSources.Add(orgId, rotationHaltTokenSource);

			// Runtime from earlier runs is carried forward, so progress reports total runtime
			// across pauses and resumes.
			var previousRuntimeSeconds = currentState.RotationState.RuntimeSeconds;
			var stopwatch = _timerProvider.CreateStopwatch();

			try
			{
				stopwatch.Start();

				if (!currentState.RotationState.IsFollowUp)
				{
					_logger.Debug($"{nameof(KeyRotationService)}.{nameof(DoRotation)}: Executing/resuming initial rotation run");

					foreach (var rotator in _rotatorFactory.GetRotationActions(orgId))
					{
						using (rotator)
						{
							rotator.ProgressEvent += (source, progressInfo) =>
							{
								// The lambda captures the currentState variable, so progress uses
								// its latest value. Math.Max keeps the runtime at least 1; for
								// example, 0 earlier seconds and 0.4 s elapsed round to 0 and
								// become 1, which keeps the file estimate's ratio defined.
								ProcessKeyRotationProgress(orgId, currentState, Math.Max(previousRuntimeSeconds + Convert.ToInt32(stopwatch.GetElapsed().TotalSeconds), 1), progressInfo);
							};
							rotator.ErrorEvent += (source, errorInfo) =>
							{
								_stateManager.RecordRotationError(orgId, errorInfo);
							};
							rotator.ErrorResolvedEvent += (source, errorInfo) =>
							{
								_stateManager.ResolveRotationError(orgId, errorInfo);
							};

							// The state is re-read before each action, so it gets the progress and
							// errors the earlier actions recorded.
							currentState = _stateManager.GetState(orgId);
							await rotator.Rotate(currentState.RotationState, rotationHaltTokenSource.Token);
						}
					}

					// set to follow up
					currentState = _stateManager.SetRotationFollowUp(orgId, 1);
				}

				// Now we do the follow-up passes
				while (currentState.RotationState.FollowUpCount <= MAX_RETRIES)
				{
					_logger.Debug($"{nameof(KeyRotationService)}.{nameof(DoRotation)}: Pausing {DELAY_BETWEEN_RETRIES_SECONDS} seconds before follow-up rotation {currentState.RotationState.FollowUpCount} of {MAX_RETRIES}");
					// Blocks the running thread for 10 s before each follow-up pass, and the halt
					// token does not interrupt this wait.
					_sleeper.Sleep(DELAY_BETWEEN_RETRIES_SECONDS * AppConstants.Time.MILLISECONDS_IN_SECOND);

					_logger.Debug($"{nameof(KeyRotationService)}.{nameof(DoRotation)}: Executing/resuming follow-up rotation {currentState.RotationState.FollowUpCount} of {MAX_RETRIES}");

					var hadMoreWork = false;

					foreach (var rotator in _rotatorFactory.GetRotationActions(orgId))
					{
						using (rotator)
						{
							rotator.ProgressEvent += (source, progressInfo) =>
							{
								ProcessKeyRotationProgress(orgId, currentState, Math.Max(previousRuntimeSeconds + Convert.ToInt32(stopwatch.GetElapsed().TotalSeconds), 1), progressInfo);
							};
							rotator.ErrorEvent += (source, errorInfo) =>
							{
								_stateManager.RecordRotationError(orgId, errorInfo);
							};
							rotator.ErrorResolvedEvent += (source, errorInfo) =>
							{
								_stateManager.ResolveRotationError(orgId, errorInfo);
							};

							// Actions with no remaining work are skipped; they are still disposed
							// because continue leaves the using block.
							if (!rotator.HasMoreWork(currentState.RotationState))
							{
								continue;
							}

							hadMoreWork = true;

							currentState = _stateManager.GetState(orgId);
							await rotator.Rotate(currentState.RotationState, rotationHaltTokenSource.Token);
						}
					}

					// mark done w/ last round of rotation
					currentState = _stateManager.SetRotationFollowUp(orgId, currentState.RotationState.FollowUpCount + 1);

					// A pass where no action had work ends the loop early, because nothing is left
					// to rotate.
					if (!hadMoreWork)
					{
						break;
					}
				}
			}
			catch (TaskCanceledException)
			{
				_logger.Debug($"{nameof(KeyRotationService)}.{nameof(DoRotation)}: Rotation tasks halted");
				// Cancellation is rethrown so the task ends cancelled and the completion
				// continuation does not run. The state stays as PauseRotation records it.
				throw;
			}
			catch (OperationCanceledException)
			{
				_logger.Debug($"{nameof(KeyRotationService)}.{nameof(DoRotation)}: Rotation tasks halted");
				throw;
			}
			catch (Exception ex)
			{
				_logger.Exception($"{nameof(KeyRotationService)}.{nameof(DoRotation)}", ex);
				throw;
			}
			finally
			{
				stopwatch.Stop();
				// Removed after halt, failure or success, so a later resume can register a new
				// halt source through Add.
				_rotationHaltTokenSources.Remove(orgId);
			}

			_logger.Info($"{nameof(KeyRotationService)}.{nameof(DoRotation)}: Rotation actions completed");

			// Reached only after a normal finish, because each catch rethrows; halted or failed
			// runs send no completion notice.
			NotifyRotationComplete(orgId);
		}

		private void ProcessKeyRotationProgress(int orgId, ServiceKeyRotationInfo currentState, int runtimeSeconds, Rotation.RotationProgressInfo progressInfo)
		{
			_logger.Debug($"{nameof(KeyRotationService)}.{nameof(ProcessKeyRotationProgress)}: Processing key rotation progress for org {orgId}: {progressInfo}");

			// The remaining time is computed from the stored totals and the latest counts, then
			// stored along with progress and runtime.
			int estimateSecondsRemaining = EstimateSecondsRemainingByProgress(currentState, runtimeSeconds, progressInfo);

			_stateManager.SetRotationProgress(orgId, progressInfo, runtimeSeconds, estimateSecondsRemaining);
		}

		private void ProcessKeyRotationCompletion(int orgId)
		{
			var preCompleteState = _stateManager.GetState(orgId);

			// A rotation paused or changed after DoRotation finished but before this continuation
			// runs is not marked complete. The throw faults the continuation instead.
			if (preCompleteState.State != ApplicationKeyRotationState.RotationInProgress)
			{
				throw new ApplicationException($"{nameof(KeyRotationService)}.{nameof(ProcessKeyRotationCompletion)}: Key rotation is not currently in progress for org {orgId}");
			}

			_logger.Debug($"{nameof(KeyRotationService)}.{nameof(ProcessKeyRotationCompletion)}: Completing key rotation for org {orgId}");
			_stateManager.CompleteRotation(orgId);
			_logger.Debug($"{nameof(KeyRotationService)}.{nameof(ProcessKeyRotationCompletion)}: Changed state to {nameof(ApplicationKeyRotationState.RotationComplete)} for org {orgId}");

			RotationTasks.Remove(orgId);
			// The org's timer is stopped and its scheduler removed, so no schedule callback
			// reaches a finished rotation.
			SchedulerServices[orgId].CancelTimer();
			SchedulerServices.Remove(orgId);
			// OrgKey id audit logs
			var orgKeys = _orgKeyProvider.ListOrgKeys(orgId).ToList();
			var activeOrgKey = orgKeys.ElementAt(0);
			var oldestOrgKey = orgKeys.ElementAt(1);

			// Uses the runtime recorded before completion as the duration of the audit entry.
			AuditLogCompleteKeyRotation(orgId, preCompleteState.RotationState.RuntimeSeconds, oldestOrgKey.IdString, activeOrgKey.IdString);
		}
		
		#region Audit Log Helper Methods
		
		/// <summary>
		/// Each audit helper calls LogAuditLong with the org id as text and "Automation", puts key
		/// ids or the estimate seconds after the 0 argument, and a duration in the last argument.
		/// </summary>
		private void AuditLogBeginKeyRotationEstimate(int orgId)
		{
			_auditLogEngine.LogAuditLong(AuditLogActions.Org.BeginEncryptionKeyRotationEstimate, orgId.ToString(), "Automation", string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, 0, string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, "", "", "", 0);
		}

		private void AuditLogCompleteKeyRotationEstimate(int orgId, int estimatedSeconds, int durationSeconds)
		{
			_auditLogEngine.LogAuditLong(AuditLogActions.Org.CompleteEncryptionKeyRotationEstimate, orgId.ToString(), "Automation", string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, 0, estimatedSeconds.ToString(), string.Empty, string.Empty, string.Empty, string.Empty, "", "", "", durationSeconds);
		}

		private void AuditLogSetNewEncryptionKey(int orgId, string newKeyId)
		{
			_auditLogEngine.LogAuditLong(AuditLogActions.Org.SetNewEncryptionKey, orgId.ToString(), "Automation", string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, 0, newKeyId, string.Empty, string.Empty, string.Empty, string.Empty, "", "", "", 0);
		}

		private void AuditLogBeginKeyRotation(int orgId, string oldKeyId, string newKeyId)
		{
			_auditLogEngine.LogAuditLong(AuditLogActions.Org.BeginEncryptionKeyRotation, orgId.ToString(), "Automation", string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, 0, oldKeyId, newKeyId, string.Empty, string.Empty, string.Empty, "", "", "", 0);
		}

		private void AuditLogPauseKeyRotation(int orgId, string oldKeyId, string newKeyId, bool isScheduled)
		{
			// A single helper covers both manual and timer-driven pauses; isScheduled selects the
			// audit action.
			_auditLogEngine.LogAuditLong(isScheduled ? AuditLogActions.Org.ScheduledPauseEncryptionKeyRotation : AuditLogActions.Org.PauseEncryptionKeyRotation, orgId.ToString(), "Automation", string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, 0, oldKeyId, newKeyId, string.Empty, string.Empty, string.Empty, "", "", "", 0);
		}

		private void AuditLogResumeKeyRotation(int orgId, string oldKeyId, string newKeyId, bool isScheduled)
		{
			// A single helper covers both manual and timer-driven resumes; isScheduled selects the
			// audit action.
			_auditLogEngine.LogAuditLong(isScheduled ? AuditLogActions.Org.ScheduledResumeEncryptionKeyRotation : AuditLogActions.Org.ResumeEncryptionKeyRotation, orgId.ToString(), "Automation", string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, 0, oldKeyId, newKeyId, string.Empty, string.Empty, string.Empty, "", "", "", 0);
		}

		private void AuditLogSetRotationSchedule(int orgId, string oldKeyId, string newKeyId)
		{
			_auditLogEngine.LogAuditLong(AuditLogActions.Org.ScheduleEncryptionKeyRotation, orgId.ToString(), "Automation", string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, 0, oldKeyId, newKeyId, string.Empty, string.Empty, string.Empty, "", "", "", 0);
		}

		private void AuditLogCompleteKeyRotation(int orgId, int durationSeconds, string oldKeyId, string newKeyId)
		{
			_auditLogEngine.LogAuditLong(AuditLogActions.Org.CompleteEncryptedKeyRotation, orgId.ToString(), "Automation", string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, 0, oldKeyId, newKeyId, string.Empty, string.Empty, string.Empty, "", "", "", durationSeconds);
		}

		#endregion

		#region Progress Calculation Helpers

		/// <summary>
		/// Estimate seconds remaining by determining the approximate throughput that the current run resulted in.
		/// </summary>
		private int EstimateSecondsRemainingByProgress(ServiceKeyRotationInfo currentState, int runtimeSeconds, Rotation.RotationProgressInfo progressInfo)
		{
			var rotationState = currentState.RotationState;
			double fieldsPerSecond = currentState.EstimateState.FieldsPerSecondConversionRate;
			double bytesPerSecond = currentState.EstimateState.BytesPerSecondConversionRate;

			// A progress report may leave counts null, and then the values stored in the rotation
			// state are used.
			var completedEncryptedDatabaseFields = progressInfo.CompletedEncryptedDatabaseFields ?? rotationState.CompletedEncryptedDatabaseFields;
			var completedEncryptedFileBytes = progressInfo.CompletedEncryptedFileBytes ?? rotationState.CompletedEncryptedFileBytes;

			// Remaining fields are divided by the estimated rate. For example, 500 total fields
			// with 100 done at 20 per second gives 20 s.
			var dbFieldRuntimeRemaining = (int)Math.Ceiling((rotationState.TotalEncryptedDatabaseFields - completedEncryptedDatabaseFields) / fieldsPerSecond);

			int estimatedFileRuntimeSeconds;
			// Before any file bytes are done, the estimated byte rate is used, because no
			// runtime-based ratio is available yet.
			if (completedEncryptedFileBytes == 0)
			{
				estimatedFileRuntimeSeconds = (int)Math.Ceiling(rotationState.TotalEncryptedFileBytes / bytesPerSecond);
			}
			else
			{
				// Scales the runtime by the share of bytes done. For example, 1000 total bytes
				// with 250 done after 60 s gives ceil(4 × 60) − 60 = 180 s left.
				estimatedFileRuntimeSeconds = (int)Math.Ceiling((1.0 * rotationState.TotalEncryptedFileBytes / completedEncryptedFileBytes) * runtimeSeconds) - runtimeSeconds;
			}

			// File and field times are added, so the two kinds of work are treated as running one
			// after the other. The examples above give 180 + 20 = 200 s.
			return estimatedFileRuntimeSeconds + dbFieldRuntimeRemaining;
		}
		
		#endregion

		#endregion

		#region Notification Helper Methods

		private void NotifyEstimateComplete(int orgId)
		{
			string subject = Resources.notificationsubject_estimatecomplete;
			// The org id is placed into the resource's format string; the same pattern is used for
			// each notice below.
			string message = string.Format(Resources.notificationbody_estimatecomplete, orgId);

			_notificationService.SendAlertNotificationMessage(subject, message);
		}

		private void NotifyEstimateCanceled(int orgId)
		{
			string subject = Resources.notificationsubject_estimatecanceled;
			string message = string.Format(Resources.notificationbody_estimatecanceled, orgId);

			_notificationService.SendAlertNotificationMessage(subject, message);
		}

		private void NotifyRotationComplete(int orgId)
		{
			string subject = Resources.notificationsubject_rotationcomplete;
			string message = string.Format(Resources.notificationbody_rotationcomplete, orgId);

			_notificationService.SendAlertNotificationMessage(subject, message);
		}

		#endregion
	}
	#endregion
}
