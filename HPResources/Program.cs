namespace HPResources
{
    using System;

    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main()
        {
            try { 
                LearnDownloader ld = new LearnDownloader();
                if (ld.isLearnUpdateNeeded())
                {
                    ld.loadLearnXml();
                    ld.buildUpdateList();
                    ld.downloadResources();
                }
            }
            catch (Exception){
                // If an error occurs when updating self test booklet, we will ignore it.
                // Since it is still working with exists content.
            }

            try {
                DisclaimerDownloader dd = new DisclaimerDownloader();
                if (dd.isDisclaimerUpdateNeeded())
                {
                    dd.loadDisclaimerXml();
                    dd.buildUpdateList();
                    dd.downloadDisclaimers();
                }
            }
            catch {
                // If an error occurs when updating self test booklet, we will ignore it.
                // Since it is still working with exists content.
            }

            try
            {
                ResourceDownloader rd = new ResourceDownloader();
                bool resourceUpdate = rd.isResourceUpdateNeeded();
                bool translationsUpdate;

                if (resourceUpdate)
                {
                    if (resourceUpdate)
                    {
                        rd.loadLocalXml();
                        rd.buildUpdateList();
                        rd.downloadResources();
                        rd.runResourceEXE();
                    }

                    translationsUpdate = rd.downloadTranslations();
                    if (translationsUpdate)
                    {
                        rd.downloadConfig();
                    }
                }

                WarrantyDownloader wd = new WarrantyDownloader();
                if (wd.isWarrantyUpdateNeeded())
                {
                    wd.downloadWarranty();
                }
            }
            catch
            {
                // If an error occurs when updating GARRIRA booklets, we will ignore it.
                // Since it is still working with exists content.
            }
        }
    }
}
