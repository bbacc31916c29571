<h2>Thank you for confirming your email.</h2>
