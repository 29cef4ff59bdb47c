/*
 * Attaches a fixed description string to any code element through the standard
 * DescriptionAttribute mechanism.
 */
using System;

namespace ChatRoom {
    [AttributeUsage(AttributeTargets.All)]
    internal class SRDescriptionAttribute : System.ComponentModel.DescriptionAttribute {
        public SRDescriptionAttribute(string description) : 
                base(description) {
        }
        
        /// <summary>
        /// Returns the constructor's text unchanged.
        /// </summary>
        public override string Description {
            get {
                return base.Description;
            }
        }
    }
}
