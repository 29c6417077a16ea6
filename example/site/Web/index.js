var homeImage = "./images/home.png";
