<h2>Please check your email to reset your password.</h2>
