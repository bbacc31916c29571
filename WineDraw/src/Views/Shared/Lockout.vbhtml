<h2>Locked out. This account has been locked out, please try again later.</h2>
