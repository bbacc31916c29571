<h2>Your password has been reset.</h2>
