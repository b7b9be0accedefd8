namespace ValteMex.VIM.DiscoveryPlugin.Notifications
{
    using ValteMex.Logging;
    using ValteMex.Orion.Core.Common;
    using ValteMex.Orion.Core.Common.Indications;
    using System;

    /// <summary>
    /// VIM discovery plugin indication publisher.
    /// </summary>
    internal class VimIndicationPublisher : VIM.Common.Notification.IIndicationPublisher
    {
        /// <summary>
        /// Report VIM indication.
        /// </summary>
        /// <param name="indication">An indication to report.</param>
        public void ReportIndication(IIndication indication)
        {
            // A null indication is rejected before any publisher is created.
            if (indication == null)
                throw new ArgumentNullException("indication");

            // A new V3 publisher is created for every reported indication.
            var iPublisher = IndicationPublisher.CreateV3();
            iPublisher.ReportIndication(indication);
        }
    }
}
