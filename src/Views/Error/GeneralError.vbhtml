<h2>Error</h2>
<p class="error">An error has occurred and the message cannot be shown.</p>
