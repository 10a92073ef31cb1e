namespace BrivaLix
{
    /// <summary>
    /// Handlers receive the animation that raised the event as their only argument.
    /// </summary>
    public delegate void AnimationEventHandler(AnimationBase sender);
}
