/*
 * Gives derived types a shallow Clone through MemberwiseClone, so reference fields are shared
 * between copies, plus overridable defaults: GetDisplayName returns null and CopyFrom does
 * nothing; Equals and GetHashCode keep reference semantics.
 */
using System;

namespace App.Cryptography {
    internal abstract class CloneableBase : RuntimeConstants, ICloneable {
        public virtual object Clone() {
            return this.MemberwiseClone();
        }

        public override bool Equals(object obj) {
            return base.Equals(obj);
        }

        public override int GetHashCode() {
            return base.GetHashCode();
        }

        public virtual string GetDisplayName() {
            return null;
        }

        public virtual void CopyFrom(CloneableBase other) {
            return;
        }
    }
}
