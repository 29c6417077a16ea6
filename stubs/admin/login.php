<?php
// Stands in for the admin files of the calling site creator program:
// the login form, checked against the username and password of password.php.
include_once("./functions.php");
include_once("./password.php");

$message = "";
if ($_SERVER['REQUEST_METHOD'] == 'POST') {
    $username = isset($_POST['username']) ? $_POST['username'] : "";
    $password = isset($_POST['password']) ? $_POST['password'] : "";
    if ($username != "" && $username === $manageUsername && $password === $managePassword) {
        $_SESSION['loggedIn'] = true;
        header('Location: manage.php');
        exit;
    }
    $message = "Identifiant ou mot de passe incorrect.";
}
?>
<!DOCTYPE html>
<html>
<head>
<meta http-equiv="Content-Type" content="text/html; charset=UTF-8" />
<title>Connexion</title>
</head>
<body>
<form method="post" action="login.php">
<?php if ($message != "") { echo "<p>" . $message . "</p>"; } ?>
<p>Identifiant <input name="username" type="text" /></p>
<p>Mot de passe <input name="password" type="password" /></p>
<p><input type="submit" value="Connexion" /></p>
</form>
</body>
</html>
