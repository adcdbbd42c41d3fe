/*
 * Implements a horizontal icon slider for Windows CE: a row of icons on a glossy rail, with a
 * rounded thumb that the user drags or taps to choose one icon. UpdateValues derives the layout
 * values that map between thumb position, icon index and how far the icon bar scrolls, so a bar
 * wider than the control scrolls in step with the thumb. Drawing composes cached bitmaps whose
 * device contexts stay open: the rail with its icons, the thumb with its mask, and an off-screen
 * buffer, all joined by BitBlt and rebuilt only when flags or sizes call for it. The mouse
 * handlers turn press, drag and release into selection changes and sliding events.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using OpenNETCF.Drawing.Imaging;

namespace DaldaLix
{
	/// <summary>
	/// DaldaLixプロジェクトで使われるバー状のスライダーコントロール
	/// </summary>
	public class SenseSlider : System.Windows.Forms.Control, IDisposable
	{
		/// <summary>
		/// Set by the constructor when the platform is not Windows CE; OnPaint then draws a
		/// placeholder text instead of calling the native drawing path.
		/// </summary>
		private bool isDesignerHosted = false;

		/// <summary>
		/// スライダーの色を決めるのに最も重要な色です。
		/// </summary>
		private Color fBorderBaseColor = Color.FromArgb(235, 235, 235);
		/// <summary>
		/// メインカラーです。デフォルトはSilverです。
		/// </summary>
		private Color fDarkBaseColor = Color.Silver;
		/// <summary>
		/// つまみの中の色です。デフォルトは黒色ですが、メインカラーとあわせるとおしゃれです。
		/// </summary>
		private Color fDarkSliderColor = Color.FromArgb(35, 35, 35);
		/// <summary>
		/// つまみの縁部分の色です。デフォルトはSilverです
		/// </summary>
		private Color fLightSliderColor = Color.Silver;
		/// <summary>
		/// つまみに載せる画像
		/// </summary>
		private SliderIcon fThumbImage = null;
		/// <summary>
		/// つまみにアイコンを表示するかどうか
		/// </summary>
		private bool fShowHoveredIconOnThumb = true;

		/// <summary>
		/// アイコンハンドルのリスト
		/// </summary>
		private List<SliderIcon> fImgList = new List<SliderIcon>();
		/// <summary>
		/// 選択中のインデックス
		/// </summary>
		private int fSelectedIndex = 0;

		/// <summary>
		/// マウスのダウンポイント
		/// </summary>
		private int mouseDownX = 0;
		/// <summary>
		/// タッチアンドホールドが有効かどうか
		/// </summary>
		private bool tapAndHoldEnabled = false;
		/// <summary>
		/// つまみ選択中かどうか
		/// </summary>
		private bool isSliding = false;
		/// <summary>
		/// つまみの始点からタッチした点までの距離
		/// </summary>
		private int touchDistance = 0;

		/// <summary>
		/// 現在のつまみのx座標
		/// </summary>
		private int currentSliderPos = 0;
		/// <summary>
		/// つまみの移動可能な最大のx座標
		/// </summary>
		private int maxSliderPos = 0;

		/// <summary>
		/// アイコンバーの最大幅
		/// </summary>
		private int iconBarWidth = 0;
		/// <summary>
		/// アイコンバーに乗っているアイコンの最大の合計幅
		/// </summary>
		private int maxIconBarOffset = 0;

		/// <summary>
		/// アイコンスペース
		/// </summary>
		private int fIconSpacing = 25;
		/// <summary>
		/// アイコンの幅
		/// </summary>
		private int fIconWidth = 64;
		/// <summary>
		/// アイコンの高さ
		/// </summary>
		private int fIconHeight = 64;

		/// <summary>
		/// 再描画を防ぐ
		/// </summary>
		private bool doNotRedraw = false;
		/// <summary>
		/// 再帰発生防止
		/// </summary>
		private bool currentlyDrawing = false;

		/// <summary>
		/// オフスクリーンビットマップ
		/// </summary>
		private Bitmap offScreenBitmap = null;
		/// <summary>
		/// The Graphics and its device context stay open for the bitmap's lifetime so Draw can
		/// BitBlt from the handle; when the buffer is rebuilt, the handle is released before the
		/// Graphics is disposed.
		/// </summary>
		private Graphics offscreenG = null;
		private IntPtr offscreenHdc = IntPtr.Zero;

		/// <summary>
		/// アイコンバー用ビットマップ
		/// </summary>
		private Bitmap barBuffer = null;
		/// <summary>
		/// Held open the same way as the off-screen pair; barHdc is the BitBlt source for the
		/// scrolled icon bar.
		/// </summary>
		private Graphics barG = null;
		private IntPtr barHdc = IntPtr.Zero;

		/// <summary>
		/// つまみ用コンバッファ
		/// </summary>
		private Bitmap sliderSelectorBuffer = null;
		private Graphics sliderSelectorG = null;
		private IntPtr sliderSelectorHdc = IntPtr.Zero;
		/// <summary>
		/// The mask is white outside the thumb's rounded shape and black inside. It is applied with
		/// SRCAND, which clears the thumb area of the target, before the thumb bitmap is ORed in
		/// with SRCPAINT.
		/// </summary>
		private Bitmap sliderSelectorMaskBuffer = null;
		private Graphics sliderSelectorMaskG = null;
		private IntPtr sliderSelectorMaskHdc = IntPtr.Zero;

		/// <summary>
		/// アイコンバーとつまみを再生成するかどうか。通常はfalse
		/// </summary>
		private bool recreateSliderbar = false;
		/// <summary>
		/// Set by the colour and size setters and by OnResize; DrawSelector clears it once it has
		/// rebuilt the thumb bitmaps.
		/// </summary>
		private bool recreateSelector = false;

		/// <summary>
		/// 上余白
		/// </summary>
		private const int topSpacing = 12;

		/// <summary>
		/// つまみの幅
		/// </summary>
		private int SliderWidth
		{
			// One icon cell is the icon plus its spacing. With the defaults, 64 + 25 makes the
			// thumb 89 pixels wide, and each icon on the bar takes the same width.
			get{ return fIconWidth + fIconSpacing;}
		}

		/// <summary>
		/// Vibrate()による振動を有効にするかどうか
		/// </summary>
		bool fHapticFeedback = true;
		/// <summary>
		/// Vibrate()による振動を有効にするかどうか
		/// </summary>
		public bool HapticFeedback
		{
			get { return fHapticFeedback; }
			set { fHapticFeedback = value; }
		}

		/// <summary>
		/// アイコン間のスペース
		/// </summary>
		public int IconSpacing
		{
			get{ return fIconSpacing; }
			set
			{
				fIconSpacing = value;
				// Layout must be recomputed before the thumb is placed, since GetSliderPosForIndex
				// scales by maxSliderPos.
				UpdateValues();
				RecreateBuffers();
				currentSliderPos = GetSliderPosForIndex(fSelectedIndex);
				Invalidate();
			}
		}

		/// <summary>
		/// つまみに表示するアイコン
		/// </summary>
		[DefaultValue(null)]
		public IImage ThumbImage
		{
			get { return fThumbImage == null ? null : fThumbImage.Image; }
			set
			{
				// Clearing the image flags the drawn thumb for rebuild, because DrawSelector does
				// not build it while an image is set, so the bitmaps may be missing or stale.
				if(value == null)
				{
					fThumbImage = null;
					recreateSelector = true;
				}
				else
					fThumbImage = new SliderIcon(value);
				Refresh();
			}
		}

		/// <summary>
		/// つまみにアイコンを表示するかどうか
		/// </summary>
		public bool ShowHoveredIconOnThumb
		{
			get { return fShowHoveredIconOnThumb; }
			set
			{
				fShowHoveredIconOnThumb = value;
				Refresh();
			}
		}

		/// <summary>
		/// スライダーの色を決めるのに最も重要な色です
		/// </summary>
		public Color BorderBaseColor
		{
			get { return fBorderBaseColor; }
			set
			{
				fBorderBaseColor = value;
				// The base colours feed both the rail and the thumb, so both cached bitmaps are
				// flagged; they are rebuilt at the next paint.
				RecreateBuffers();
				Invalidate();
			}
		}

		/// <summary>
		/// メインカラーです
		/// </summary>
		public Color DarkBaseColor
		{
			get { return fDarkBaseColor; }
			set
			{
				fDarkBaseColor = value;
				RecreateBuffers();
				Invalidate();
			}
		}

		/// <summary>
		/// つまみの中の色です。
		/// </summary>
		public Color DarkSliderColor
		{
			get { return fDarkSliderColor; }
			set
			{
				fDarkSliderColor = value;
				// Only the thumb uses this colour, so the rail bitmap is kept.
				recreateSelector = true;
				Invalidate();
			}
		}

		/// <summary>
		/// つまみの縁部分の色です
		/// </summary>
		public Color LightSliderColor
		{
			get { return fLightSliderColor; }
			set
			{
				fLightSliderColor = value;
				recreateSelector = true;
				Invalidate();
			}
		}
		
		public new Color BackColor
		{
			get { return base.BackColor; }
			set
			{
				base.BackColor = value;
				// Flags the thumb for rebuild. The non-transparent paint path fills the top margin
				// with this colour on every paint.
				recreateSelector = true;
				Invalidate();
			}
		}
		
		/// <summary>
		/// アイコンの個数
		/// </summary>
		public int NoOfIcons{get{ return fImgList.Count; }}

		/// <summary>
		/// 選択中のアイコンのインデックス
		/// </summary>
		public int SelectedIndex
		{
			get { return fSelectedIndex; }
			set
			{
				// Out-of-range values are ignored without error, so setting this with no icons has
				// no effect.
				if(value < 0 || value >= NoOfIcons)
					return;
				else SetSelectedIndex(value);
			}
		}
		
		/// <summary>
		/// アイコンのサイズ
		/// </summary>
		public Size IconSize
		{
			get { return new Size(fIconWidth, fIconHeight); }
			set
			{
				fIconWidth = value.Width;
				fIconHeight = value.Height;
				UpdateValues();
				RecreateBuffers();
				Invalidate();
			}
		}
		/// <summary>
		/// バッファを再作製するように指示する
		/// </summary>
		private void RecreateBuffers()
		{
			// This only sets flags; nothing is rebuilt until Draw and DrawSelector run at the next
			// paint.
			recreateSliderbar = recreateSelector = true;
		}

		public SenseSlider()
			: base()
		{
			isDesignerHosted = (Environment.OSVersion.Platform == PlatformID.WinCE) ? false : true;
			InitializeComponent();
			fBorderBaseColor = Color.FromArgb(235, 235, 235);
			fDarkBaseColor = Color.Silver;
		}

		/// <summary>
		/// リサイズ
		/// </summary>
		protected override void OnResize(EventArgs e)
		{
			// A new width changes maxSliderPos, so the thumb is placed again for the same selected
			// index. Draw rebuilds the rail bitmap when its size no longer matches.
			UpdateValues();
			recreateSelector = true;
			currentSliderPos = GetSliderPosForIndex(fSelectedIndex);
			Invalidate();
			base.OnResize(e);
		}

		/// <summary>
		/// アイコン追加
		/// </summary>
		public void AddIcon(IImage icon)
		{
			// Appending does not change the selected index, but it changes the step between icon
			// positions, so the thumb moves to the selection's new position.
			fImgList.Add(new SliderIcon(icon));
			UpdateValues();
			RecreateBuffers();
			currentSliderPos = GetSliderPosForIndex(fSelectedIndex);
			Invalidate();
		}

		/// <summary>
		/// アイコン削除
		/// </summary>
		public void RemoveIconAt(int index)
		{
			if(index >= 0 && index < NoOfIcons)
			{
				fImgList.RemoveAt(index);
				UpdateValues();
				// When the selected icon is removed, the selection moves to the previous icon, or
				// to 0 when the first one is removed. When an earlier icon is removed, the index
				// follows the selected icon.
				if(fSelectedIndex == index)
					SetSelectedIndex(index > 0 ? index - 1 : 0);
				else if(fSelectedIndex > index)
					SetSelectedIndex(fSelectedIndex - 1);
				// Needed even when the selected index stays the same, because the step between
				// positions changed with the icon count.
				currentSliderPos = GetSliderPosForIndex(fSelectedIndex);
				RecreateBuffers();
				Invalidate();
			}
		}

		/// <summary>
		/// 再描画を防ぐ、バルク変更したいときに
		/// EndUpdate()で解除する
		/// </summary>
		public void BeginUpdate()
		{
			// Only OnPaint checks this flag. Setters still call Invalidate, but those paints are
			// dropped until EndUpdate.
			doNotRedraw = true;
		}

		/// <summary>
		/// 再描画を有効化
		/// </summary>
		public void EndUpdate()
		{
			doNotRedraw = false;
			Invalidate();
		}
		
		/// <summary>
		/// 現在の値から下記の値を決定する
		/// maxSliderPos
		/// iconBarWidth
		/// maxIconBarOffset
		/// </summary>
		public void UpdateValues()
		{
			// Example with Width 240 and the 64/25 defaults: the thumb may travel to 240 - 89 =
			// 151. Five icons make a bar 445 wide, so the bar can scroll 445 - 240 = 205 pixels.
			maxSliderPos = Width - SliderWidth;
			iconBarWidth = NoOfIcons * (fIconWidth + fIconSpacing);
			maxIconBarOffset = iconBarWidth - Width;
			if(maxIconBarOffset < 0) //アイコンバーが画面幅より小さい場合
			{
				// Two icons give a bar of 178, which is less than 240. The bar is then stretched
				// to the control width and does not scroll, and the thumb's last stop is 89, the
				// left edge of the second cell.
				maxIconBarOffset = 0;
				iconBarWidth = Width;
				maxSliderPos = (NoOfIcons - 1) * (fIconWidth + fIconSpacing);
			}
		}

		/// <summary>
		/// 色の輝度を修正する関数
		/// </summary>
		/// <param name="c1">対象の色</param>
		/// <param name="factor">輝度の倍数</param>
		/// <returns>修正された色</returns>
		private Color AdjustBrightness(Color c1, Single factor)
		{
			// Each channel is scaled, capped at 255 and truncated. Alpha is dropped, so the result
			// is opaque. A channel of 192 (Silver) becomes 240 at 1.25 and 144 at 0.75.
			Single r = (c1.R * factor > 255f ? 255f : c1.R * factor);
			Single g = (c1.G * factor > 255f ? 255f : c1.G * factor);
			Single b = (c1.B * factor > 255f ? 255f : c1.B * factor);
			return Color.FromArgb((int)r, (int)g, (int)b);
		}

		private void DrawSliderBG(Graphics g, Rectangle r)
		{
			int height = r.Height;

			//6本の線
			Pen borderPen = new Pen(fBorderBaseColor);
			// The top six rows of the rail, from top to bottom: dark, two border-colour rows,
			// dark, a dimmed row at 0.75 brightness, and dark.
			Pen darkPen = new Pen(fDarkBaseColor);
			Pen brightPen = new Pen(AdjustBrightness(fDarkBaseColor, 0.75f));
			int topOfWayWithoutMeshes = r.Top;
			g.DrawLine(darkPen, r.Left, topOfWayWithoutMeshes, r.Left + r.Width, topOfWayWithoutMeshes);
			g.DrawLine(borderPen, r.Left, topOfWayWithoutMeshes + 1, r.Left + r.Width, topOfWayWithoutMeshes + 1);
			g.DrawLine(borderPen, r.Left, topOfWayWithoutMeshes + 2, r.Left + r.Width, topOfWayWithoutMeshes + 2);
			g.DrawLine(darkPen, r.Left, topOfWayWithoutMeshes + 3, r.Left + r.Width, topOfWayWithoutMeshes + 3);
			g.DrawLine(brightPen, r.Left, topOfWayWithoutMeshes + 4, r.Left + r.Width, topOfWayWithoutMeshes + 4);
			g.DrawLine(darkPen, r.Left, topOfWayWithoutMeshes + 5, r.Left + r.Width, topOfWayWithoutMeshes + 5);
			borderPen.Dispose();
			darkPen.Dispose();
			brightPen.Dispose();

			//6ピクセルオフセット
			int topOfWay = topOfWayWithoutMeshes + 6;

			//先の上辺から下辺までの高さ
			height = r.Height - topOfWay;

			// Worked bands for r.Height 100 and r.Top 0, which give height 94: the first gradient
			// covers y 6–24, the light band 24–35, the second gradient 34–52, the lower gradient
			// 52–86 and the remainder 86–100.
			Color gradBrightColor = AdjustBrightness(fDarkBaseColor, 1.25f);
			Color gradBrightColor2 = AdjustBrightness(fDarkBaseColor, 1.1f);

			//白っぽいブラシ
			SolidBrush lessDarkBrush = new SolidBrush(gradBrightColor);

			//上段グラデーション
			GradientFill.Fill(g,
							new Rectangle(r.Left,
							              topOfWay,
							              r.Width,
							              height / 4 - height / 16),
							              fDarkBaseColor,
							              gradBrightColor,
							              GradientFill.FillDirection.TopToBottom);

			//上段中央の白
			g.FillRectangle(lessDarkBrush,
							r.Left,
							topOfWay + height / 4 - height / 16,
							r.Width,
							height / 8);

			//下段上半分グラデーション
			GradientFill.Fill(g,
							new Rectangle(r.Left,
										  topOfWay + (height / 4) + (height / 16),
										  r.Width,
										  height / 4 - height / 16),
										  gradBrightColor,
										  gradBrightColor2,
										  GradientFill.FillDirection.TopToBottom);

			//下段の上端オフセット
			topOfWay += height / 2 - 1;

			//下段グラデーション
			GradientFill.Fill(g,
							new Rectangle(r.Left,
										  topOfWay,
										  r.Width,
										  height / 4 + height / 8),
										  fDarkBaseColor,
										  gradBrightColor,
										  GradientFill.FillDirection.TopToBottom);

			//下段の残り
			SolidBrush remainderBrush = new SolidBrush(AdjustBrightness(gradBrightColor, 1.02f));

			// The remainder runs down to r.Height, taking up what the integer divisions above left
			// over.
			g.FillRectangle(remainderBrush,
							new Rectangle(r.Left,
										  topOfWay + (height / 4) + (height / 8),
										  r.Width,
										  r.Height - (topOfWay + (height / 4) + (height / 8))));

			remainderBrush.Dispose();
			lessDarkBrush.Dispose();
		}

		/// <summary>
		/// アイコンを描画
		/// </summary>
		/// <param name="hdc">描画ターゲット</param>
		/// <param name="_topSpacing">上端のスペース</param>
		/// <param name="height">描画する高さ</param>
		private void DrawIcons(IntPtr hdc, int _topSpacing, int height)
		{
			// Icons sit in cells of fIconWidth + fIconSpacing starting at x 0, each inset by half
			// the spacing. When the bar fits the control, cell i starts at slider position i *
			// SliderWidth.
			if(NoOfIcons == 0) return;
			
			int createX = 0;
			int createY = _topSpacing + 6; //6ピクセル分のオフセット
			// Centred in the space below the six rail rows. With height 88 and 64-pixel icons,
			// createdY = 6 + ((88 - 6) / 2 - 32) = 15.
			int createdY = createY + ((height - createY) / 2 - fIconHeight / 2); //中央座標
			for(int i = 0; i < NoOfIcons; i++)
			{
				fImgList[i].Draw(hdc, createX + fIconSpacing / 2, createdY, fIconWidth, fIconHeight);
				createX += fIconWidth + fIconSpacing;
			}
		}

		/// <summary>
		/// つまみ部分を描画
		/// </summary>
		/// <param name="target">描画先</param>
		/// <param name="currentOffset">xオフセット</param>
		/// <param name="y">yオフセット</param>
		private void DrawSelector(IntPtr target, int currentOffset, int y)
		{
			// The thumb bitmaps are built only when no thumb image is set and they are missing or
			// flagged; later calls reuse them and only blit.
			int x = 0;

			// ハンドルがなかったら、ハンドルを作る
			if(fThumbImage == null && ( sliderSelectorBuffer == null || recreateSelector))
			{
				//nullじゃなければ解放と作り直し
				if(sliderSelectorG != null)
				{
					// Each handle is released before its Graphics is disposed, and both are
					// dropped before the bitmap they draw into.
					if(sliderSelectorHdc != IntPtr.Zero)
						sliderSelectorG.ReleaseHdc(sliderSelectorHdc);
					sliderSelectorG.Dispose();
				}
				if(sliderSelectorMaskG != null)
				{
					if(sliderSelectorMaskHdc != IntPtr.Zero)
						sliderSelectorMaskG.ReleaseHdc(sliderSelectorMaskHdc);
					sliderSelectorMaskG.Dispose();
				}
				if(sliderSelectorMaskBuffer != null)
					sliderSelectorMaskBuffer.Dispose();
				if(sliderSelectorBuffer != null)
					sliderSelectorBuffer.Dispose();

				// The bitmap is filled black first, so everything outside the rounded shape is
				// zero and leaves the target unchanged under the SRCPAINT blit.
				sliderSelectorBuffer = new Bitmap(fIconWidth + fIconSpacing, Height, System.Drawing.Imaging.PixelFormat.Format32bppRgb);

				recreateSelector = false;
				sliderSelectorG = System.Drawing.Graphics.FromImage(sliderSelectorBuffer);

				int roundCornerWidth = 25;
				int roundCornerHeight = 25;

				// The gradients begin borderSize (12) pixels down, below the rounded top edge.
				int borderSize = roundCornerHeight / 2;
				int width = fIconWidth + fIconSpacing;
				int height = Height - borderSize;

				Pen borderPen = new Pen(fLightSliderColor);

				SolidBrush blackBrush = new SolidBrush(Color.Black);
				sliderSelectorG.FillRectangle(blackBrush, 0, 0, sliderSelectorBuffer.Width, sliderSelectorBuffer.Height);
				blackBrush.Dispose();

				// The rounded rectangle is drawn Height + 25 tall, taller than the bitmap, so only
				// its top corners show as rounded and the bottom is cut off square.
				Win32Helper.FillRoundedRectangle(sliderSelectorG, borderPen, fDarkSliderColor, new Rectangle(x, 0, fIconWidth + fIconSpacing, Height + roundCornerHeight), new Size(roundCornerWidth, roundCornerHeight));

				// 透過用のBMPを縁部分だけに近い状態でつくる。
				sliderSelectorMaskBuffer = new Bitmap(SliderWidth, Height, System.Drawing.Imaging.PixelFormat.Format32bppRgb);
				sliderSelectorMaskG = System.Drawing.Graphics.FromImage(sliderSelectorMaskBuffer);

				using(SolidBrush whiteBrush = new SolidBrush(Color.White))
					sliderSelectorMaskG.FillRectangle(whiteBrush, 0, 0, sliderSelectorMaskBuffer.Width, sliderSelectorMaskBuffer.Height);

				using(Pen cBorderPen = new Pen(Color.Black))
					Win32Helper.FillRoundedRectangle(sliderSelectorMaskG, cBorderPen, Color.Black, new Rectangle(x, 0, fIconWidth + fIconSpacing, Height + roundCornerHeight), new Size(roundCornerWidth, roundCornerHeight));

				// 取り出す
				sliderSelectorMaskHdc = sliderSelectorMaskG.GetHdc();

				using(SolidBrush LSliderBrush = new SolidBrush(AdjustBrightness(fLightSliderColor, 1.1f)))
				{
					// コンバッファの上部に明るいグラデーション
					GradientFill.Fill(sliderSelectorG, new Rectangle(x + 1, borderSize, width - 2, height / 3), fDarkSliderColor, fLightSliderColor, GradientFill.FillDirection.TopToBottom);

					// 下に暗いグラデーション
					GradientFill.Fill(sliderSelectorG, new Rectangle(x + 1, borderSize + height / 3, width - 2, height - height / 3), fLightSliderColor, fDarkSliderColor, GradientFill.FillDirection.TopToBottom);
				}

				// ベタ塗りはやめて図形に照準を合わす。
				Win32Helper.FillRoundedRectangle(sliderSelectorG, borderPen, Color.Empty, new Rectangle(x + 4, 4, fIconWidth + fIconSpacing - 8, Height + roundCornerHeight), new Size(roundCornerWidth - 6, roundCornerHeight - 6));

				// 容器を解放してハンドルを取り出す
				borderPen.Dispose();

				sliderSelectorHdc = sliderSelectorG.GetHdc();
			}

			//現在位置
			x = currentSliderPos;

			// つまみ画像がない場合
			if(fThumbImage == null)
			{
				// 透明塗り
				Win32Helper.BitBlt(target, x, y, SliderWidth, Height, sliderSelectorMaskHdc, 0, 0, Win32Helper.SRCAND);
				// 本描画
				Win32Helper.BitBlt(target, x, y, SliderWidth, Height, sliderSelectorHdc, 0, 0, Win32Helper.SRCPAINT);
			}
			//つまみ画像がある場合
			else
			{
				// With a thumb image set, the image is stretched to the thumb size and drawn
				// without a mask.
				fThumbImage.Draw(target, x, y, SliderWidth, Height);
			}


			//つまみに現在のアイコンを表示する
			if(fShowHoveredIconOnThumb == true)
			{
				// While sliding, the icon shown is the one under the thumb; half a step is added
				// so that truncation rounds to the nearest icon. Otherwise it is the committed
				// selection. isSliding is only set when there are two or more icons, so NoOfIcons
				// - 1 is not zero here.
				SliderIcon hoveredIcon = null;
				if(isSliding)
					hoveredIcon = fImgList[GetIndexForSliderPos(currentSliderPos + maxSliderPos / (NoOfIcons - 1) / 2)]; //つまみとの当たり判定を正確に
				else
					hoveredIcon = fImgList[fSelectedIndex];

				if(hoveredIcon != null)
				{
					// Inset by half the spacing and centred vertically, the same placement the bar
					// uses for each icon.
					hoveredIcon.Draw(target, x + fIconSpacing / 2, y + Height / 2 - fIconHeight / 2, fIconWidth, fIconHeight);
				}
			}
		}

		/// <summary>
		/// メインの描画関数
		/// </summary>
		/// <param name="g">描画ターゲット</param>
		/// <param name="x">デスティネーションX</param>
		/// <param name="y">デスティネーションY</param>
		/// <param name="transparentBackground">背景を透過にするか</param>
		private void Draw(Graphics g, int x, int y, bool transparentBackground)
		{
			///オフスクリーン作製 すでにあるバッファとサイズが異なる場合は作り直す
			if(!transparentBackground && (offScreenBitmap != null && offScreenBitmap.Width == ClientRectangle.Width && offScreenBitmap.Height == ClientRectangle.Height) == false)
			{
				// Rebuilt only on the non-transparent path, and only when the client size has
				// changed; the transparent path draws without this buffer.
				if(offscreenG != null)
				{
					if(offscreenHdc != IntPtr.Zero)
						offscreenG.ReleaseHdc(offscreenHdc);
					offscreenG.Dispose();
				}
				if(offScreenBitmap != null)
					offScreenBitmap.Dispose();
				offScreenBitmap = new Bitmap(ClientRectangle.Width, ClientRectangle.Height, System.Drawing.Imaging.PixelFormat.Format32bppRgb);
				offscreenG = System.Drawing.Graphics.FromImage(offScreenBitmap);
				offscreenHdc = offscreenG.GetHdc();
			}

			// つくってない場合
			if(barBuffer == null ||
			   recreateSliderbar ||
			   barBuffer.Width != iconBarWidth ||
			   barBuffer.Height != ClientRectangle.Height - topSpacing)
			{

				//もとあったら解放と作り直し
				recreateSliderbar = false;
				// The rail bitmap is as wide as the whole icon bar. It is redrawn with its icons
				// only when flagged or when the bar width or client height has changed.
				if(barG != null)
				{
					if(barHdc != IntPtr.Zero)
						barG.ReleaseHdc(barHdc);
					barG.Dispose();
				}
				if(barBuffer != null)
					barBuffer.Dispose();
				barBuffer = new Bitmap(iconBarWidth, ClientRectangle.Height - topSpacing, System.Drawing.Imaging.PixelFormat.Format32bppRgb);
				barG = System.Drawing.Graphics.FromImage(barBuffer);
				
				// スライダー描画
				DrawSliderBG(barG, new Rectangle(0, 0, iconBarWidth, Height - topSpacing));
				// The handle is taken after the GDI+ background drawing and before DrawIcons,
				// which draws into the device context.
				barHdc = barG.GetHdc();

				// アイコン生成なら
				if(fImgList.Count > 0)
				{
					DrawIcons(barHdc, 0, barBuffer.Height);

				}
			}

			//ターゲットのデバイスコンテキストを取得
			IntPtr targetHdc = g.GetHdc();
			// The transparent case paints straight onto targetHdc, and the off-screen handle is kept.
			IntPtr paintHdc = offscreenHdc;

			// 透過でなければ上余白を塗りつぶす。透過の場合はデバイスコンテキストを、先ほど取得した値にする
			if(!(transparentBackground))
			{
				//乗っている支持体で描画範囲の背景を塗る
				GradientFill.Fill(offscreenHdc, new Rectangle(0, 0, Width, topSpacing), BackColor, BackColor, 255, GradientFill.FillDirection.TopToBottom);
			}
			else
				paintHdc = targetHdc;

			// 色物は全部できた。あとは貼り付けて塗るだけだ。
			// バーどりょー底部分
			int paintY = topSpacing;
			// On the transparent path drawing goes straight to the caller's surface, so the
			// caller's y is applied here; otherwise y is applied when the off-screen buffer is
			// copied.
			if(transparentBackground)
				paintY += y;

			//アイコンバーの描画開始地点
			int iconBarOffset = 0;
			// The bar scrolls in proportion to the thumb. With maxSliderPos 151 and
			// maxIconBarOffset 205, a thumb at 75 scrolls the bar 75 * 205 / 151 = 101 pixels.
			// When the bar fits, the offset stays 0.
			if(NoOfIcons > 1)
				iconBarOffset = currentSliderPos * maxIconBarOffset / maxSliderPos;

			//アイコンバーを貼付
			Win32Helper.BitBlt(paintHdc, 0, paintY, Width, Height - topSpacing, barHdc, iconBarOffset, 0, Win32Helper.SRCCOPY);

			// カーソルを書くどりょー
			// アイコン生成なら
			if(fImgList.Count > 0)
			{
				// The thumb's top is the rail top minus topSpacing, so it starts at the top of the
				// control and covers the margin above the rail.
				DrawSelector(paintHdc, currentSliderPos, paintY - topSpacing);
			}

			//透過でなければ
			if(!transparentBackground)
			 	//オフスクリーンバッファを本チャン
				 Win32Helper.BitBlt(targetHdc, x, y, offScreenBitmap.Width, offScreenBitmap.Height, offscreenHdc, 0, 0, Win32Helper.SRCCOPY);

			// Released on both paths, after the transparent drawing or after the final copy.
			g.ReleaseHdc(targetHdc);

		}

		/// <summary>
		/// 描画関数
		/// </summary>
		/// <param name="g">描画ターゲット</param>
		private void Draw(Graphics g)
		{
			Draw(g, 0, 0, false);
		}
		
		/// <summary>
		/// 描画
		/// </summary>
		/// <param name="e">操作コンテキスト</param>
		protected override void OnPaint(PaintEventArgs e)
		{
			// Paints are dropped between BeginUpdate and EndUpdate, and while another paint is in
			// progress.
			if(doNotRedraw)
				return;
			if(currentlyDrawing) // 再入不可
				return;
			currentlyDrawing = true;

			// Fills in the layout values if they were never computed while icons exist.
			if(iconBarWidth == 0 && NoOfIcons > 0)
				UpdateValues();
			
			//デザイン時用描画
			if(isDesignerHosted)
			{
				using(SolidBrush b = new SolidBrush(SystemColors.Control))
				{
					e.Graphics.FillRectangle(b, ClientRectangle);
				}
				using(SolidBrush b = new SolidBrush(Color.Black))
				{
					StringFormat sc = new StringFormat();
					sc.Alignment = StringAlignment.Center;
					sc.LineAlignment = StringAlignment.Center;
					e.Graphics.DrawString("DaldaLix SenseSlider\nSorry, no design time support due to windows mobile API calls.", Font, b, ClientRectangle, sc);
				}
			}
			//実機上での描画
			else
			{
				//定義済みの描画関数を元に描画
				Draw(e.Graphics);
			}
			currentlyDrawing = false;
		}
		
		/// <summary>
		/// デバイスコンテキストに、指定してある場所に指定してあるサイズでアイコンを描画する
		/// </summary>
		/// <param name="target">描画ターゲット</param>
		/// <param name="index">描画するアイコンのインデックス</param>
		/// <param name="left">デバイスコンテキストのx座標</param>
		/// <param name="top">デバイスコンテキストのy座標</param>
		/// <param name="width">描画する幅</param>
		/// <param name="height">描画する高さ</param>
		public void DrawIcon(Graphics target, int index, int left, int top, int width, int height)
		{
			// Out-of-range indexes draw nothing. The device context is borrowed from target only
			// for this one draw.
			if(index < 0 || index >= NoOfIcons)
			{
				
			}
			else
			{
				IntPtr hdc = target.GetHdc();
				fImgList[index].Draw(hdc, left, top, width, height);
				target.ReleaseHdc(hdc);
			}
		}

		/// <summary>
		/// 背景描画を抑止する、この関数は空
		/// </summary>
		protected override void OnPaintBackground(PaintEventArgs e)
		{
		}

		/// <summary>
		/// マウスダウン時に呼ばれる
		/// </summary>
		/// <param name="e">操作コンテキスト</param>
		protected override void OnMouseDown(MouseEventArgs e)
		{
			// Only the left button is handled, and only with at least two icons. A press on the
			// thumb starts dragging and records where inside the thumb it landed, so the thumb
			// does not jump under the finger.
			if(e.Button == MouseButtons.Left && NoOfIcons > 1)
			{
				if(e.X >= currentSliderPos && e.X <= currentSliderPos + SliderWidth) //つまみを押していたら
				{
					isSliding = true;
					touchDistance = e.X - currentSliderPos;
					RaiseStartedSliding();
				}
				else //そうでない場合
				{
					int hoveredIndex = -1;
					// When the bar fits, cell i starts at slider position i * SliderWidth, so the
					// slider mapping yields the tapped cell; a tap right of the last icon gives -1
					// and is ignored. When the bar scrolls, the tap is shifted by the bar offset:
					// with offset 101, a tap at x 20 lands at 121 / 89, which is icon 1.
					if(maxIconBarOffset == 0)
						hoveredIndex = GetIndexForSliderPos(e.X);
					else
					{
						int iconBarOffset = 0;
						if(NoOfIcons > 1)
							iconBarOffset = currentSliderPos * maxIconBarOffset / maxSliderPos;
						
						int nowX = iconBarOffset + e.X;
						
						hoveredIndex = nowX / (fIconWidth + fIconSpacing);
					}
					
					if(hoveredIndex != -1) //マウスポインタはだめよ :O
					{
						//HTCデバイス以外では機能するかわかりません
						//ていうかしないかも
						if(fHapticFeedback)
							Win32Helper.Vibrate();

						// Moves the thumb to the icon at once, and raises SelectedIndexChanged if
						// the index differs.
						SetSelectedIndex(hoveredIndex);
					}
					// Remembered so OnMouseMove can turn a drag that began as a tap into sliding.
					mouseDownX = e.X;
					tapAndHoldEnabled = true;
				}
			}
			base.OnMouseDown(e);
		}

		/// <summary>
		/// マウスが動いたとき。つまみをスライドしている場合はつまみを左右に動かす
		/// </summary>
		/// <param name="e">操作コンテキスト</param>
		protected override void OnMouseMove(MouseEventArgs e)
		{
			if(isSliding == true)
			{
				// The hovered index is computed before and after the move, with the same half-step
				// rounding as DrawSelector, so OnSliding fires only when the thumb crosses into
				// another icon's range.
				int previousHoveredIndex = GetIndexForSliderPos(currentSliderPos + maxSliderPos / (NoOfIcons - 1) / 2);
				int refinedMovement = e.X - touchDistance; //マウスのX座標よりもつまみがはみ出してしまう場合は微修正

				// Clamped to 0..maxSliderPos so the thumb stays on the rail.
				if(refinedMovement > maxSliderPos)
					refinedMovement = maxSliderPos;
				if(refinedMovement < 0)
					refinedMovement = 0;

				currentSliderPos = refinedMovement;
				int nowHoveredIndex = GetIndexForSliderPos(currentSliderPos + maxSliderPos / (NoOfIcons - 1) / 2);
				if(previousHoveredIndex != nowHoveredIndex)
					RaiseOnSliding(nowHoveredIndex);
				Invalidate();
			}
			else
			{
				// A tap that drags more than fIconWidth horizontally becomes a slide, with the
				// thumb centred under the finger. With the defaults, its left edge goes to e.X -
				// 44, clamped to the rail, and touchDistance keeps it centred on later moves.
				if(tapAndHoldEnabled == true && Math.Abs(e.X - mouseDownX) > fIconWidth)
				{
					isSliding = true;
					currentSliderPos = Math.Min(Math.Max(e.X - IconSpacing / 2 - fIconWidth / 2, 0), maxSliderPos);
					touchDistance = IconSpacing / 2 + fIconWidth / 2;
					RaiseStartedSliding();
				}
			}
			base.OnMouseMove(e);
		}

		/// <summary>
		/// マウスアップ後呼ばれる。つまみスライドが有効だった場合は、最も近いアイコンにつまみをスナップさせる
		/// </summary>
		/// <param name="e">操作コンテキスト</param>
		protected override void OnMouseUp(MouseEventArgs e)
		{
			// On release the thumb snaps to the nearest icon by adding half a step before
			// truncating. With maxSliderPos 151 and five icons the half step is 151 / 4 / 2 = 18,
			// so a thumb at 20 gives 38 / 151 * 4 = 1.006, which is icon 1.
			if(isSliding == true)
			{
				isSliding = false;
				
				int selected = -1;
				//ポジションわりだして
				selected = GetIndexForSliderPos(currentSliderPos + maxSliderPos / (NoOfIcons - 1) / 2);

				// SetSelectedIndex also moves currentSliderPos to the icon's exact position, so
				// the thumb jumps from where it was dropped. StoppedSliding is raised after any
				// SelectedIndexChanged.
				SetSelectedIndex(selected);
				RaiseStoppedSliding();
			}
			// Cleared on every release, so a later move without a press cannot start a slide.
			tapAndHoldEnabled = false;
			base.OnMouseUp(e);
		}

		/// <summary>
		/// 現在の選択アイコンのインデックスから、つまみの座標を割り出す
		/// </summary>
		/// <param name="index">インデックス</param>
		/// <returns>つまみの座標</returns>
		private int GetSliderPosForIndex(int index)
		{
			// Spreads indexes evenly over 0..maxSliderPos: with five icons and maxSliderPos 151,
			// index 2 gives 0.5 * 151 = 75. With one icon or none, the thumb stays at 0.
			if(NoOfIcons > 1)
				return (int)(((float)index / (NoOfIcons - 1)) * maxSliderPos);
			else return 0;
		}

		/// <summary>
		/// つまみの座標から、現在のつまみがどのアイコンの範囲にいるかを割り出す
		/// </summary>
		/// <param name="sliderPos">つまみのx座標</param>
		/// <returns>アイコンのインデックス</returns>
		private int GetIndexForSliderPos(int sliderPos)
		{
			// The inverse of GetSliderPosForIndex, truncating toward zero. Results at or past the
			// icon count, and negative results, become -1; with fewer than two icons the result is
			// 0.
			int retVal = 0;
			if(NoOfIcons > 1)
				retVal = (int)(((float) sliderPos / maxSliderPos) * (NoOfIcons - 1));
			if(retVal >= NoOfIcons || retVal < 0)
				retVal = -1;
			return retVal;
		}

		/// <summary>
		/// 選択アイコンを選択する
		/// </summary>
		/// <param name="index">インデックス</param>
		private void SetSelectedIndex(int index)
		{
			// The event is raised after fSelectedIndex and the thumb position are updated, so
			// handlers read the new state. The closing Invalidate is skipped if a
			// SelectedIndexChanged handler has already changed the selection again; that nested
			// call invalidates on its own.
			bool isDifferent = (fSelectedIndex != index);
			fSelectedIndex = index;
			currentSliderPos = GetSliderPosForIndex(index);
			
			//違う場合は変更イベント発信
			if(isDifferent)
				RaiseSelectedIndexChanged();

			//再描画
			if(fSelectedIndex == index)
				Invalidate();
		}
		
		#region イベント
		/// <summary>
		/// 選択中のアイコンのインデックスが変わったときに発生するイベント
		/// </summary>
		public event SelectedIndexChanged_EventHandler SelectedIndexChanged;
		/// <summary>
		/// 選択中のアイコンのインデックスが変わったときに発生するイベント
		/// </summary>
		protected virtual void RaiseSelectedIndexChanged(){if(SelectedIndexChanged != null) SelectedIndexChanged(this, new EventArgs());}
		/// <summary>
		/// 選択インデックス変更イベントのイベントハンドラ
		/// </summary>
		public delegate void SelectedIndexChanged_EventHandler(object sender, EventArgs e);

		/// <summary>
		/// スタートスライドイベント。
		/// </summary>
		public event StartedSliding_EventHandler StartedSliding;
		public delegate void StartedSliding_EventHandler(object sender, EventArgs e);
		/// <summary>
		/// スタートスライドイベント。
		/// </summary>
		protected virtual void RaiseStartedSliding()
		{
			// Handlers run synchronously inside the mouse handler that started the slide.
			if(StartedSliding != null)
			{
				StartedSliding(this, new EventArgs());
			}
		}

		/// <summary>
		/// スライド終了イベント。
		/// </summary>
		public event StoppedSliding_EventHandler StoppedSliding;
		public delegate void StoppedSliding_EventHandler(object sender, EventArgs e);
		/// <summary>
		/// スライド終了イベント。
		/// </summary>
		protected virtual void RaiseStoppedSliding(){if(StoppedSliding != null) StoppedSliding(this, new EventArgs());}

		/// <summary>
		/// スライドイベントの引数
		/// </summary>
		public class OnSlidingEventArgs : EventArgs
		{
			/// <summary>
			/// カーソルがあるアイコンのインデックス
			/// </summary>
			public readonly int HoveredIndex;
			public OnSlidingEventArgs(int _hoveredIndex)
			{
				HoveredIndex = _hoveredIndex;
			}
		}
		/// <summary>
		/// スライドイベント。カーソルがあるアイコンのインデックスを取れる。
		/// </summary>
		public event OnSliding_EventHandler OnSliding;
		public delegate void OnSliding_EventHandler(object sender, OnSlidingEventArgs e);
		/// <summary>
		/// スライドイベント。カーソルがあるアイコンのインデックスを取れる。
		/// </summary>
		/// <param name="hoveredIndex">カーソルインデックス</param>
		protected virtual void RaiseOnSliding(int hoveredIndex){if(OnSliding != null) OnSliding(this, new OnSlidingEventArgs(hoveredIndex));}
		#endregion

		/// <summary>
		/// 任意のHDCに描画する
		/// </summary>
		public void DrawSenseSliderToBuffer(Graphics target, int x, int y, bool transparentBackground)
		{
			// Lets a host draw the slider onto its own surface. With transparentBackground, the
			// rail and thumb go straight onto target offset by y and the top margin is left
			// untouched; otherwise the whole off-screen image is copied to (x, y).
			Draw(target, x, y, transparentBackground);
		}

		/// <summary>
		/// 指定したbuttonがMouseDownを発生させる
		/// </summary>
		public void VirtualMouseDown(MouseEventArgs e)
		{
			// Feeds input from a host that draws the slider itself. Coordinates must be in the
			// slider's own client space, because the handlers compare e.X with currentSliderPos
			// directly.
			OnMouseDown(e);
		}

		/// <summary>
		/// 指定したbuttonがMouseMoveを発生させる
		/// </summary>
		public void VirtualMouseMove(MouseEventArgs e)
		{
			OnMouseMove(e);
		}

		/// <summary>
		/// 指定したbuttonがMouseUpを発生させる
		/// </summary>
		public void VirtualMouseUp(MouseEventArgs e)
		{
			OnMouseUp(e);
		}
		
		/// <summary>
		/// もう使われないコントロールの解放は自分で行いましょう
		/// </summary>
		void IDisposable.Dispose()
		{
			// As an explicit interface implementation, this runs only when called through an
			// IDisposable reference. It releases the cached bitmaps before the base disposal.
			if(offScreenBitmap != null)
				offScreenBitmap.Dispose();
			if(sliderSelectorBuffer != null)
				sliderSelectorBuffer.Dispose();
			if(barBuffer != null)
				barBuffer.Dispose();
			base.Dispose();
		}
		/// <summary>
		/// もう使われないコントロールは解放してくださいな
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			// components holds the container created in InitializeComponent.
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}
		
		#region Sense sliderにあるアイコン情報
		/// <summary>
		/// Pairs an image with a source rectangle that covers the full size reported by
		/// GetPhysicalDimension, so each Draw stretches the whole image into the given target
		/// rectangle.
		/// </summary>
		class SliderIcon
		{
			public readonly IImage Image;
			public readonly RECT srcRect;
			public SliderIcon(IImage icon)
			{
				Image = icon;
				Size sz;
				icon.GetPhysicalDimension(out sz);
				srcRect = new RECT(0, 0, sz.Width, sz.Height);
			}

			public void Draw(IntPtr hdc, Rectangle targetRect)
			{
				Image.Draw(hdc, new RECT(targetRect), srcRect);
			}
			public void Draw(IntPtr hdc, int x, int y, int width, int height)
			{
				Image.Draw(hdc, new RECT(new Rectangle(x, y, width, height)), srcRect);
			}
		}
		#endregion

		/// <summary>
		/// Creates the container that Dispose(bool) releases.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
		}

		private System.ComponentModel.IContainer components = null;
	}
}
