/*
 * Both virtual methods return null here; derived classes can override them to supply values.
 */
namespace SqlNormalization {
    internal class ArgumentProvider {
        public virtual object[] GetArguments() {
            object[] arguments = null;
            return arguments;
        }

        public virtual ArgumentProvider WithName(string name) {
            ArgumentProvider provider = null;
            return provider;
        }
    }
}
