using System;
using System.Web;
using System.Web.Mvc;

namespace PelvaRen.Controllers
{
    public class HomeController : Controller
    {
        public ActionResult Index()
        {
            ViewBag.Title = "Home Page";

            return View();
        }
    }
}
