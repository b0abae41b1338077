/*
 * Carries one progress report: a text detail, a percentage and the caller's state object, all
 * fixed by the constructor and read through getters only.
 */
using System;
using System.Security.Permissions;

namespace IXVEVO.ActiveCheckLocalMode.ServiceFacade
{
    [Serializable, HostProtection(SecurityAction.LinkDemand, SharedState = true)]
    public class ACLMProgressChangedEventArgs : EventArgs
    {
        /// <summary>
        /// Unlike the two fields below this one is not readonly, but only the constructor assigns
        /// it.
        /// </summary>
        private string aclmEventDetails;
        private readonly int progressPercentage;
        private readonly object userState;

        public ACLMProgressChangedEventArgs(string aclmEventDetails, int progressPercentage, object userState)
        {
            this.aclmEventDetails = aclmEventDetails;
            // Stored as passed; nothing here checks that it lies between 0 and 100.
            this.progressPercentage = progressPercentage;
            this.userState = userState;
        }

        public string ACLMEventDetails
        {
            get {return aclmEventDetails;}
        }

        public int ProgressPercentage
        {
            get { return progressPercentage; }
        }

        public object UserState
        {
            get { return userState;}
        }
    }
}
