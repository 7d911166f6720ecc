/*
 * Holds a pair of integers, pre and post, and raises PropertyChanged with the property's name each
 * time a setter assigns one, even when the value is unchanged. The constructor writes the fields
 * directly, so construction raises no event.
 */
using System;
using System.ComponentModel;

namespace CModule.Classes.Presence
{
    public class CTS_Allineamento : INotifyPropertyChanged
    {

        private int _pre;
        private int _post;

        private void Invoker(MulticastDelegate Event, EventArgs e, object sender = null)
        {
            if (Event == null)
                return;

            if (sender == null)
                sender = this;

            foreach (var item in Event.GetInvocationList())
            {
                // Handlers whose target is an ISynchronizeInvoke needing a thread switch are
                // queued with BeginInvoke and may run after the setter returns; all others run at
                // once, with sender defaulting to this.
                if (!(item.Target is System.ComponentModel.ISynchronizeInvoke target) || !target.InvokeRequired)
                {
                    item.DynamicInvoke(sender, e);
                }
                else
                {
                    target.BeginInvoke(item, new object[] { sender, e });
                }
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

       public  int pre { 

            get { return _pre; }
            set { 
                _pre = value;
                Invoker(PropertyChanged, new PropertyChangedEventArgs("pre"));

            } 
        }
        
        public int post
        {
            get { return _post; }
            set
            {
                _post = value;
                Invoker(PropertyChanged, new PropertyChangedEventArgs("post"));

            }
        }


        public CTS_Allineamento(int pre_, int post_)
        {
            _pre = pre_;
            _post = post_;
        }


}
}
