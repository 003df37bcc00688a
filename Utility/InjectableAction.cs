using System;


namespace Utility
{
    /// <summary>
    /// Execute an Action<T> with state.
    /// Pre-allocates a Action to store state without creating a closure.
    /// TInputs  - type of inputs to action execution
    /// KLocalVariables - (constant) extra variables permanent to the action
    /// </summary>
    public struct InjectableAction<TInputs, KLocalVariables>
    {
        private Action<TInputs, KLocalVariables> _action;
        /// <summary>
        /// The action gets a copy of a value-type state, so its changes are not kept. A
        /// reference-type state is shared between calls and threads.
        /// </summary>
        private KLocalVariables _localVars;

        /// <summary>
        /// Reconstitute an action and store its local state. State is not locked - the action will
        /// be able to modify itself. The action should probably just be an immutable static method or 
        /// will be hard to reason about.
        /// </summary>
        public InjectableAction(Action<TInputs, KLocalVariables> action, KLocalVariables localVars)
        {
            // A null action throws NullReferenceException here. Only delegates whose target method
            // is static pass.
            if (!action.Method.IsStatic)
                throw new InvalidOperationException("Action must be static, or it defeats the purpose if InjectableAction - state can get injected.");

            _action = action;
            _localVars = localVars;
        }

        /// <summary>
        /// Execute the action in its current state with input parameters. The action has its local variables
        /// injected to it (not a closure). Usefulf for parameterising Actions as they're multithreaded.
        /// </summary>
        /// <param name="inputs"></param>
        public void Execute(TInputs inputs)
        {
            // A default-constructed struct has a null action, so Execute does nothing.
            _action?.Invoke(inputs, _localVars);
        }
    }
}
