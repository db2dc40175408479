/*
 * Holds a volatile flag that SignalCancel sets, visible across threads.
 */
namespace SqlNormalization 
{
  internal class CancelFlag 
  {
    private volatile bool cancelled = false;
    
    public void SignalCancel() {
      this.cancelled = true;
    }
  }
}
