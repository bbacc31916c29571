<h2>WineDraw</h2>
<p>The Christmas party elimination game.</p>
