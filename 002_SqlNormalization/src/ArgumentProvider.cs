/*
 * A base provider whose two virtual members return null unless a subclass overrides them.
 */
namespace SqlNormalization {
    internal class ArgumentProvider {
        public virtual object[] GetArguments() {
            return null;
        }

        public virtual ArgumentProvider WithName(string name) {
            return null;
        }
    }
}
