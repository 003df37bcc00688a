// Stand-in for GARNEMEX.CS (not in the tree): a button that shows a colour read through ColorGetter and, when
// clicked, lets the user pick a new one, handed to ColorSetter.
using Button = System.Windows.Controls.Button;
using System.Windows.Media;
using Color = System.Windows.Media.Color;

namespace GARNEMEX.CS.UI
{
    public class ColorControlButton : Button
    {
        public Func<Color> ColorGetter;
        public Action<Color> ColorSetter;

        /// <summary>Shows the colour the getter gives now.</summary>
        public void UpdateColor()
        {
            if (ColorGetter != null)
                Background = new SolidColorBrush(ColorGetter());
        }

        protected override void OnClick()
        {
            base.OnClick();
            using var dialog = new System.Windows.Forms.ColorDialog();
            if (ColorGetter != null)
            {
                Color c = ColorGetter();
                dialog.Color = System.Drawing.Color.FromArgb(c.A, c.R, c.G, c.B);
            }
            if (dialog.ShowDialog() != System.Windows.Forms.DialogResult.OK)
                return;
            System.Drawing.Color picked = dialog.Color;
            ColorSetter?.Invoke(Color.FromArgb(picked.A, picked.R, picked.G, picked.B));
            UpdateColor();
        }
    }
}
