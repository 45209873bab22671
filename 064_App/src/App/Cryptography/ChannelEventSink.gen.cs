/*
 * Runs a single command over an SSH session and forwards the channel's events to an attached
 * ChannelEventSink. ExecuteCommand holds the lock zs for the whole run. It loops on qD until vh()
 * is true, takes N from cU("session") and sends bcl to it with "exec". When
 * ((ITimeoutSettings)this).c > 0, it then waits through WaitForExit until bcp is true. Drain takes
 * the "CommandHasExited" and "CloseStdIn" settings itself and passes any other to the base class.
 */
namespace App.Cryptography {
    #region Using Directives

    using System;

    using nsoftware.IPWorksSSH.System;
    using nsoftware.IPWorksSSH;

    #endregion

    internal sealed class ExecChannel2 : ChannelBase {
        /// <summary>
        /// Stays null unless the entity given to the constructor or Attach is a ChannelEventSink,
        /// and while it is null every event override drops its event.
        /// </summary>
        private ChannelEventSink sink = null;
        #region Constructors and Destructors

        public ExecChannel2(object entity, object ep) :
            base(entity, ep) {
            if (entity is ChannelEventSink) {
                sink = (ChannelEventSink) entity;
            }
            o(true);
            ((ITimeoutSettings) this).N(true);
            p = false;
        }

        /// <summary>
        /// Puts p back to false after the base reset, the same value the constructor leaves it at.
        /// </summary>
        public override void ResetState() {
            base.ResetState();
            p = false;
       }

        /// <summary>
        /// An entity that is not a ChannelEventSink leaves any earlier sink in place, though the
        /// base class still receives it.
        /// </summary>
        public override void Attach(
            object entity
            ) {
            if (entity is ChannelEventSink) {
                sink = (ChannelEventSink) entity;
            }
            base.Attach(entity);
        }

        public override void Detach() {
            sink = null;
            base.Detach();
        }
        #endregion

        #region Behavior Control
        #endregion

        #region Methods and Properties
        /// <summary>
        /// "CommandHasExited" returns bcp as text, so it gives "True" or "False". "CloseStdIn"
        /// waits for exit, calls UB() even if the wait throws, and returns an empty string.
        /// </summary>
        protected internal override string Drain(
            SettingReader c
            ) {            
            if (c.v("CommandHasExited")) {
                return "" + bcp;
            }
            if (c.v("CloseStdIn")) {
                try {
                    WaitForExit();
                }
                finally {
                    UB();
                }
            } else {
                return base.Drain(c);
            }
            return "";
        } 

        public override void ExecuteCommand(string command) {
            lock (zs) {
                // Read before the empty-command check, which returns before the try block, so a
                // null or empty command triggers neither UB nor B.
                bool wasDisconnected = !vh() && ((ITimeoutSettings) this).c > 0;

                if (command == null || (command.Length <= 0)) {
                    return;
                }
                try {
                    m();
                    // A command that already ends with X() is left unchanged, so the suffix is
                    // never doubled.
                    if (!command.EndsWith(X())) {
                        command += X();
                    }
                    bcl = command;
                    if (!vh()) {
                        UB(true);
                    }
                    // This loop has no timeout of its own and keeps calling qD until vh() returns
                    // true.
                    while (!vh()) {
                        qD();
                    }
                    if (((ITimeoutSettings) this).c == 0) {
                        UB();
                    }
                    // Actually Execute the command.
                    N = cU("session");
                    w(N, "exec", bcl);
                    y();

                    // bcm goes through F only when ByteBufferHelper.EW returns false for it.
                    if (!ByteBufferHelper.EW(bcm)) {
                        F(bcm);
                    }
                    N.mu();
                    // When c is 0, the call returns right after N.mu() without waiting for exit.
                    if (((ITimeoutSettings) this).c > 0) {
                        WaitForExit();
                    }
                } catch (Exception ex) {
                    // Every failure is rewrapped with code 1033. An SshException coded 301 keeps
                    // its own message, without the prefix.
                    string msg = "Error executing command: " + SshException.Q(ex);
                    if (ex is SshException && 
                        ((SshException) ex).c() == 301) {
                        msg = SshException.Q(ex);
                    }
                    b(new SshException(ex, 1033, msg));
                } finally {
                    if (wasDisconnected) {
                        UB(false);
                    }
                    if (((ITimeoutSettings) this).c > 0) {
                        UB();
                    }
                    B();
                }
            }
        }

        /// <summary>
        /// If vh() turns false before bcp is set, N is cleared and error 1001 is thrown. After
        /// exit, an SshException from N.mD() goes to OnError instead of being thrown, and N is
        /// cleared either way.
        /// </summary>
        private void WaitForExit() {
            lock (zs) {
                while (!bcp) {
                    qD();
                    if (bcp) break;
                    if (!vh()) {
                        N = null;
                        throw new SshException (1001, "Command execution failed: server disconnected before the process exited.");
                    }
                }

                try {
                    if (N != null) {
                        N.mD();
                    }
                } catch (SshException ex) {
                    OnError(ex.c(), ex.G());
                } finally {
                    N = null;
                }
            }
        }
        #region Event Firing Methods
        public override void OnConnected(int ne,
            string ce) {
            if (sink != null) {
                sink.FireConnected(ne, ce);
            }
        }
        
        public override void OnDisconnected(int nl,
            string cl) {
            if (sink != null) {
                sink.FireDisconnected(nl, cl);
            }
        }
    
        public override void OnError(int a,
            string b) {
            if (sink != null) {
                sink.FireError(a, b);
            }
        }
        
        public override void OnStderr(byte[] a) {
            if (sink != null) {
                sink.FireStderr(a);
            }
        }
        
        public override void OnStdout(byte[] a) {
            if (sink != null) {
                sink.FireStdout(a);
            }
        }
        #endregion
        #endregion
    }
}
