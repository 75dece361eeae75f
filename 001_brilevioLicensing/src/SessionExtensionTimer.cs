using System;
using System.Timers;

namespace brilevio.Licensing
{
    /// <summary>
    /// Facilitates integration between the license session and user applications.
    /// </summary>
    /// <remarks>
    /// <para>Use method <see cref="Update"/> to tell the timer your session validity
    /// obtained from <see cref="Product.GetSessionValidityAsync" /> or <see cref="Product.ExtendSessionAsync" />.
    /// This will set an internal timer to raise <c>LicenseCheckNecessary</c> once the
    /// validity duration of the session has elapsed. If the timer event occurs, your application should call
    /// <see cref="Product.GetSessionValidityAsync" /> and if the validity has expired or not
    /// been extended, take appropriate action. To stop the timer, call <see cref="Stop"/>.</para>
    /// </remarks>
    public class SessionExtensionTimer
    {
        private readonly Timer _notificationTimer;

        /// <summary>
        /// Fires once the session validity duration last passed to <see cref="Update"/> has elapsed.
        /// Don't perform any heavy logic here.
        /// </summary>
        /// <seealso cref="Product.GetSessionValidityAsync"/>
        public event EventHandler LicenseCheckNecessary;

        /// <summary>
        /// Initializes a new instance of the <see cref="SessionExtensionTimer"/> class.
        /// </summary>
        public SessionExtensionTimer()
        {
            _notificationTimer = new Timer();
            // One-shot timer: each Update schedules at most one LicenseCheckNecessary.
            _notificationTimer.AutoReset = false;
            _notificationTimer.Elapsed += (s, e) =>
            {
                // Elapsed runs on a thread-pool thread, so handlers run off the caller's thread.
                this.LicenseCheckNecessary?.Invoke(this, EventArgs.Empty);
            };
        }

        /// <summary>
        /// Update the session extension timer with the latest session validity information.
        /// </summary>
        /// <param name="validity">Session validity information obtained from <see cref="Product.GetSessionValidityAsync" />
        /// or <see cref="Product.ExtendSessionAsync" />.</param>
        public void Update(SessionValidity validity)
        {
            // Stopped first so that an earlier schedule can never fire after new validity arrives.
            // An invalid or expired validity leaves the timer stopped.
            _notificationTimer.Stop();
            if (!validity.IsValid)
            {
                return;
            }
            TimeSpan timeLeft = validity.ValidityDuration;
            if (timeLeft <= TimeSpan.Zero)
            {
                return;
            }

            // the TimeSpan has sub-millisecond accuracy, but the interval is in milliseconds
            int intervalMs = (int)Math.Ceiling(timeLeft.TotalMilliseconds);
            // Guards against a duration too long for int, where the cast can come out
            // non-positive. The timer then waits int.MaxValue ms. Example: 1.2 ms rounds up to 2.
            if (intervalMs <= 0)
            {
                intervalMs = int.MaxValue;
            }
            _notificationTimer.Interval = intervalMs;
            _notificationTimer.Start();
        }

        /// <summary>
        /// Stop the timer. While the timer is stopped no <c>LicenseCheckNecessary</c> messages are sent.
        /// </summary>
        public void Stop()
        {
            _notificationTimer.Stop();
        }
    }
}
