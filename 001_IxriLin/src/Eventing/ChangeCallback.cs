namespace Eventing
{
    internal delegate void ChangeCallback();
}
